' Extends DBManagerProcurement with data-access routines for production planning, accounting
' vendor codes and printable box labels. PlanningProductionLines records a number of boxes for
' each order line in a second planning row cloned from its Status 0 row, copying one flower detail
' row with it. ApplyOrderLinesAssortments hands each order line to a stored procedure, and both
' methods run all their statements of one call inside a single transaction.
' GetGreatPlainsVendorCode resolves a vendor or carrier code from a shipment's monetary
' adjustment. The two label builders fetch a script template from
' GetShippingLabelPrinterModelScripts for every row, fill its angle-bracket tokens from that row
' and concatenate the results; no fields are kept between calls.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports System.Data
Imports System.Text
Imports JalriNo.Tools
Imports JalriNo.Flowers.BusinessEntities
Imports GalviNor.Core


Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon


    ''' <summary>
    ''' OrderLineIds and ListOfBoxes are parallel lists: entry ii of ListOfBoxes is the box count
    ''' for entry ii of OrderLineIds, so ListOfBoxes must be at least as long or indexing throws and
    ''' the whole call rolls back. AnalisysType "Real" works with Status 2 rows that have no
    ''' scenario; any other value works with Status 1 rows of ScenarioId. Returns True after commit;
    ''' on failure it rolls back and rethrows, so False never reaches a caller.
    ''' </summary>
    Public Function PlanningProductionLines(OrderLineIds As List(Of Integer), ListOfBoxes As List(Of Integer), Status As Integer, AnalisysType As String, ScenarioId As Integer) As Boolean
        Dim SqlConnection1 As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Transact As SqlTransaction
        Dim cmdText As String
        Dim Result As Boolean
        Dim ii As Integer = 0
        ' The loop bound comes from OrderLineIds alone; an empty list commits an empty transaction
        ' and returns True.
        Dim iNumRows As Integer = OrderLineIds.Count
        Dim dt As New DataTable
        Dim OtherFlowerOrderId As Integer
        Dim OthersBoxes As Integer

        Try
            SqlConnection1.Open()
            ' Every command in the loop shares this transaction, so a failure on one order line
            ' also undoes the order lines already processed.
            Transact = SqlConnection1.BeginTransaction()
            Command.Connection = SqlConnection1
            Command.CommandType = CommandType.Text
            Command.Transaction = Transact
            For ii = 0 To iNumRows - 1
                OtherFlowerOrderId = OrderLineIds(ii)
                OthersBoxes = ListOfBoxes(ii)
                cmdText = ""
                'Editar filas campos
                If AnalisysType = "Real" Then
                    ' A zero or negative box count skips the order line entirely.
                    If OthersBoxes > 0 Then
                        Dim cuenta = 0

                        ' Chooses between creating the Status 2 row and topping up an existing
                        ' one; the count is compared with 0, so several such rows still take the
                        ' top-up path, which then touches only one of them.
                        cmdText = " SELECT COUNT(*) FROM tblproductionPlanningOrderLines WHERE OrderLineId = " & OtherFlowerOrderId.ToString() & " AND Status = 2"
                        Command.CommandText = cmdText
                        cuenta = Command.ExecuteScalar()

                        If cuenta = 0 Then

                            ' The first Status 0 row is the template for the new row; if the order
                            ' line has none, the loop does nothing and no boxes are recorded.
                            cmdText = " SELECT TOP(1) * FROM tblproductionPlanningOrderLines WHERE OrderLineId = " & OtherFlowerOrderId.ToString() & " AND Status = 0"
                            dt = GetDataTable(cmdText, Command)
                            For Each dr As DataRow In dt.Rows
                                ' Units goes through CDec so it can be written as a decimal
                                ' literal below.
                                Dim BoxesSum = CDec(dr("Units"))
                                ' The new row copies order line, planning order, units and creator
                                ' from the template and gets Priority 1, Boxes = OthersBoxes,
                                ' IsBuiltIn 0, Status 2 and a NULL ScenarioId.
                                cmdText = " INSERT INTO tblProductionPlanningOrderLines (OrderLineId, ProductionPlanningOrderId, Priority, Units, Boxes, DateCreated,"
                                cmdText = cmdText & " CreatedBy, IsBuiltIn, Status, ScenarioId, DatePlanningModified)"
                                cmdText = cmdText & " VALUES ("
                                cmdText = cmdText & dr("OrderLineId").ToString() & ","
                                cmdText = cmdText & dr("ProductionPlanningOrderId").ToString() & ","
                                cmdText = cmdText & "1" & ","
                                ' Under a culture with a decimal comma, 12.5 prints as "12,5",
                                ' which SQL would read as two separate values; the Replace writes
                                ' it as 12.5.
                                cmdText = cmdText & BoxesSum.ToString().Replace(",", ".") & ","
                                cmdText = cmdText & OthersBoxes.ToString() & ","
                                cmdText = cmdText & " GETDATE(),"
                                cmdText += FormatSQLString(dr("CreatedBy")) + ","
                                cmdText = cmdText & "0"
                                cmdText = cmdText & ","
                                cmdText = cmdText & "2"
                                cmdText = cmdText & ","
                                cmdText = cmdText & "NULL"
                                cmdText = cmdText & ","
                                cmdText = cmdText & "GETDATE())"
                                Command.CommandText = cmdText
                                Command.ExecuteNonQuery()

                                ' Takes the same boxes off every Status 0 row of the order line:
                                ' 10 boxes in the base row and OthersBoxes 4 leave 6 there and 4
                                ' in the new Status 2 row.
                                cmdText = " UPDATE tblProductionPlanningOrderLines SET Boxes = Boxes - " & OthersBoxes.ToString() & " WHERE OrderLineId = " & OtherFlowerOrderId.ToString() & " AND Status = 0"
                                Command.CommandText = cmdText
                                Command.ExecuteNonQuery()

                                Dim ProductionPlanningOrderLineId As Integer
                                Dim OrderLineId As Integer = CInt(dr("OrderLineId"))

                                ' Finds the new row's id as the highest id for the order line,
                                ' which relies on the row just inserted having the largest
                                ' identity value; it runs on the same transaction, so it sees that
                                ' insert.
                                cmdText = " SELECT MAX(ProductionPlanningOrderLineId) FROM tblproductionPlanningOrderLines WHERE  OrderLineId = " & OrderLineId.ToString()
                                Command.CommandText = cmdText
                                ProductionPlanningOrderLineId = Command.ExecuteScalar()

                                Dim dt2 As New DataTable
                                ' Reads the flower detail of the template row (dr's id, not the
                                ' new one); only its first row is copied.
                                cmdText = " SELECT TOP(1) * FROM tblProductionPlanningOrderLinesFlowers WHERE ProductionPlanningOrderLineId = " & dr("ProductionPlanningOrderLineId").ToString()
                                Command.CommandText = cmdText
                                dt2 = GetDataTable(cmdText, Command)
                                For Each dr2 As DataRow In dt2.Rows
                                    ' Stems and Bunches are converted to Decimal so the
                                    ' comma-to-dot Replace applies to them as it does to Units.
                                    Dim StemsSum = CDec(dr2("Stems"))
                                    Dim Bunches = CDec(dr2("Bunches"))
                                    ' The copy hangs off the new planning row with IsPrimary 0 and
                                    ' IsBuiltIn 0, keeping the template's code, flower ids, stems,
                                    ' sequence number and bunches.
                                    cmdText = " INSERT INTO tblProductionPlanningOrderLinesFlowers(ProductionPlanningOrderLineId, IsPrimary, Code, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, Stems, DateCreated, CreatedBy, IsBuiltIn, SequenceNumber, Bunches) "
                                    cmdText = cmdText & " VALUES ("
                                    cmdText = cmdText & ProductionPlanningOrderLineId.ToString() & ","
                                    cmdText = cmdText & "0" & ","
                                    cmdText += FormatSQLString(dr2("Code")) + ","
                                    cmdText = cmdText & dr2("FlowerTypeId").ToString() & ","
                                    cmdText = cmdText & dr2("FlowerGradeId").ToString() & ","
                                    cmdText = cmdText & dr2("FlowerColorId").ToString() & ","
                                    ' A NULL FlowerVarietyId would print as an empty string and
                                    ' leave a gap in the VALUES list, so the literal NULL is
                                    ' written instead.
                                    If Not TypeOf dr2("FlowerVarietyId") Is DBNull Then
                                        cmdText = cmdText & dr2("FlowerVarietyId").ToString() & ","
                                    Else
                                        cmdText = cmdText & " NULL" & ","
                                    End If
                                    cmdText = cmdText & StemsSum.ToString().Replace(",", ".") & ","
                                    cmdText = cmdText & "GETDATE()" & ","
                                    cmdText += FormatSQLString(dr2("CreatedBy")) + ","
                                    cmdText = cmdText & "0" & ","
                                    cmdText = cmdText & dr2("SequenceNumber").ToString() & ","
                                    cmdText = cmdText & Bunches.ToString().Replace(",", ".") & ")"
                                    Command.CommandText = cmdText
                                    Command.ExecuteNonQuery()
                                Next
                            Next
                        Else
                            ' A Status 2 row already exists: its Boxes grow by OthersBoxes, and
                            ' ModifiedBy is taken from that row's own CreatedBy because the method
                            ' has no user parameter.
                            cmdText = " SELECT TOP(1) * FROM tblproductionPlanningOrderLines WHERE OrderLineId = " & OtherFlowerOrderId.ToString() & " AND Status = 2"
                            dt = GetDataTable(cmdText, Command)
                            For Each dr As DataRow In dt.Rows
                                cmdText = " UPDATE tblproductionPlanningOrderLines SET Boxes = Boxes + " & OthersBoxes.ToString() & ","
                                cmdText = cmdText & " DateModified = GETDATE(),"
                                cmdText += " ModifiedBy = " + FormatSQLString(dr("CreatedBy")) + ","
                                cmdText = cmdText & " DatePlanningModified = GETDATE()"
                                cmdText = cmdText & " WHERE ProductionPlanningOrderLineId = " & dr("ProductionPlanningOrderLineId").ToString()
                                Command.CommandText = cmdText
                                Command.ExecuteNonQuery()

                                ' Same subtraction from the Status 0 rows as on the insert path,
                                ' so the two rows keep their total: with 3 boxes already split off
                                ' and a base of 7, OthersBoxes 4 gives 7 in the Status 2 row and 3
                                ' in the base.
                                cmdText = " UPDATE tblProductionPlanningOrderLines SET Boxes = Boxes - " & OthersBoxes.ToString() & " WHERE OrderLineId = " & OtherFlowerOrderId.ToString() & " AND Status = 0"
                                Command.CommandText = cmdText
                                Command.ExecuteNonQuery()
                            Next
                        End If
                    End If

                Else
                    ' Scenario branch: the same shape as above, but keyed on Status 1 and
                    ' ScenarioId, and the Status 0 rows' Boxes are not reduced on either path.
                    If OthersBoxes > 0 Then
                        Dim cuenta = 0

                        ' A count of 0 for this scenario leads to a new scenario row; otherwise
                        ' one existing row is topped up.
                        cmdText = " SELECT COUNT(*) FROM tblproductionPlanningOrderLines WHERE OrderLineId = " & OtherFlowerOrderId.ToString() & " AND Status = 1 AND ScenarioId = " & ScenarioId.ToString()
                        Command.CommandText = cmdText
                        cuenta = Command.ExecuteScalar()

                        If cuenta = 0 Then

                            cmdText = " SELECT TOP(1) * FROM tblproductionPlanningOrderLines WHERE OrderLineId = " & OtherFlowerOrderId.ToString() & " AND Status = 0"
                            dt = GetDataTable(cmdText, Command)
                            For Each dr As DataRow In dt.Rows
                                ' Unlike the Real branch, the inserted row takes the caller's
                                ' Status and ScenarioId instead of fixed values.
                                cmdText = " INSERT INTO tblProductionPlanningOrderLines (OrderLineId, ProductionPlanningOrderId, Priority, Units, Boxes, DateCreated,"
                                cmdText = cmdText & " CreatedBy, IsBuiltIn, Status, ScenarioId, DatePlanningModified)"
                                cmdText = cmdText & " VALUES ("
                                cmdText = cmdText & dr("OrderLineId").ToString() & ","
                                cmdText = cmdText & dr("ProductionPlanningOrderId").ToString() & ","
                                cmdText = cmdText & "1" & ","
                                ' Units is formatted straight from the column value, so the
                                ' comma-to-dot Replace depends on how that value's type prints in
                                ' the current culture.
                                cmdText = cmdText & dr("Units").ToString().Replace(",", ".") & ","
                                cmdText = cmdText & OthersBoxes.ToString() & ","
                                cmdText = cmdText & " GETDATE(),"
                                cmdText += FormatSQLString(dr("CreatedBy")) + ","
                                cmdText = cmdText & "0"
                                cmdText = cmdText & ","
                                cmdText = cmdText & Status.ToString()
                                cmdText = cmdText & ","
                                cmdText = cmdText & ScenarioId.ToString()
                                cmdText = cmdText & ","
                                cmdText = cmdText & "GETDATE())"
                                Command.CommandText = cmdText
                                Command.ExecuteNonQuery()

                                Dim ProductionPlanningOrderLineId As Integer
                                Dim OrderLineId As Integer = CInt(dr("OrderLineId"))

                                ' Same highest-id lookup as in the Real branch; it is not filtered
                                ' by scenario or status, only by order line.
                                cmdText = " SELECT MAX(ProductionPlanningOrderLineId) FROM tblproductionPlanningOrderLines WHERE  OrderLineId = " & OrderLineId.ToString()
                                Command.CommandText = cmdText
                                ProductionPlanningOrderLineId = Command.ExecuteScalar()

                                Dim dt2 As New DataTable
                                cmdText = " SELECT TOP(1) * FROM tblProductionPlanningOrderLinesFlowers WHERE ProductionPlanningOrderLineId = " & dr("ProductionPlanningOrderLineId").ToString()
                                Command.CommandText = cmdText
                                dt2 = GetDataTable(cmdText, Command)
                                For Each dr2 As DataRow In dt2.Rows
                                    cmdText = " INSERT INTO tblProductionPlanningOrderLinesFlowers(ProductionPlanningOrderLineId, IsPrimary, Code, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, Stems, DateCreated, CreatedBy, IsBuiltIn, SequenceNumber, Bunches) "
                                    cmdText = cmdText & " VALUES ("
                                    cmdText = cmdText & ProductionPlanningOrderLineId.ToString() & ","
                                    cmdText = cmdText & "0" & ","
                                    cmdText += FormatSQLString(dr2("Code")) + ","
                                    cmdText = cmdText & dr2("FlowerTypeId").ToString() & ","
                                    cmdText = cmdText & dr2("FlowerGradeId").ToString() & ","
                                    cmdText = cmdText & dr2("FlowerColorId").ToString() & ","
                                    If Not TypeOf dr2("FlowerVarietyId") Is DBNull Then
                                        cmdText = cmdText & dr2("FlowerVarietyId").ToString() & ","
                                    Else
                                        cmdText = cmdText & " NULL" & ","
                                    End If
                                    cmdText = cmdText & dr2("Stems").ToString().Replace(",", ".") & ","
                                    cmdText = cmdText & "GETDATE()" & ","
                                    cmdText += FormatSQLString(dr2("CreatedBy")) + ","
                                    cmdText = cmdText & "0" & ","
                                    cmdText = cmdText & dr2("SequenceNumber").ToString() & ","
                                    cmdText = cmdText & dr2("Bunches").ToString().Replace(",", ".") & ")"
                                    Command.CommandText = cmdText
                                    Command.ExecuteNonQuery()
                                Next
                            Next
                        Else
                            ' Tops up one existing scenario row by OthersBoxes; the Status 0 row
                            ' is left as it is.
                            cmdText = " SELECT TOP(1) * FROM tblproductionPlanningOrderLines WHERE OrderLineId = " & OtherFlowerOrderId.ToString() & " AND Status = 1 AND ScenarioId = " & ScenarioId.ToString()
                            dt = GetDataTable(cmdText, Command)
                            For Each dr As DataRow In dt.Rows
                                cmdText = " UPDATE tblproductionPlanningOrderLines SET Boxes = Boxes + " & OthersBoxes.ToString() & ","
                                cmdText = cmdText & " DateModified = GETDATE(),"
                                cmdText += " ModifiedBy = " + FormatSQLString(dr("CreatedBy")) + ","
                                cmdText = cmdText & " DatePlanningModified = GETDATE()"
                                cmdText = cmdText & " WHERE ProductionPlanningOrderLineId = " & dr("ProductionPlanningOrderLineId").ToString()
                                Command.CommandText = cmdText
                                Command.ExecuteNonQuery()
                            Next
                        End If
                    End If

                End If
            Next

            ' Set before Commit; if Commit throws, the Catch path still rolls back and rethrows.
            Result = True

            Transact.Commit()
        Catch ex As Exception
            ' Transact is Nothing only when Open or BeginTransaction failed, in which case there
            ' is nothing to roll back.
            If Transact IsNot Nothing Then Transact.Rollback()
            Result = False
            Throw ex
        Finally
            ' Cleanup runs on both success and failure; the transaction is disposed after its
            ' Commit or Rollback.
            SqlConnection1.Close()
            SqlConnection1.Dispose()
            Command.Dispose()
            If Transact IsNot Nothing Then Transact.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Runs the stored procedure Production_GenerateProductionPlanningOrderLine once per order line
    ''' with that id and UserName, all in one transaction, so either every order line is processed
    ''' or none is. Returns True after commit; otherwise rolls back and rethrows.
    ''' </summary>
    Public Function ApplyOrderLinesAssortments(OrderLineIds As List(Of Integer), UserName As String) As Boolean
        Dim SqlConnection1 As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Transact As SqlTransaction
        Dim cmdText As String
        Dim Result As Boolean
        Dim ii As Integer = 0
        Dim iNumRows As Integer = OrderLineIds.Count

        Try
            SqlConnection1.Open()
            Transact = SqlConnection1.BeginTransaction()
            Command.Connection = SqlConnection1
            Command.Transaction = Transact
            For ii = 0 To iNumRows - 1
                Dim OrderLineId As Integer = OrderLineIds(ii)
                Command.CommandType = CommandType.StoredProcedure
                Command.CommandText = "Production_GenerateProductionPlanningOrderLine"
                Command.Parameters.AddWithValue("@OrderLineId", OrderLineId)
                Command.Parameters.AddWithValue("@User", UserName)
                Command.ExecuteNonQuery()
                ' The same command object is reused for every order line, so the parameters must
                ' be cleared or the next iteration would add a second @OrderLineId and @User.
                Command.Parameters.Clear()
                Command.CommandText = ""
            Next

            Result = True
            Transact.Commit()
        Catch ex As Exception
            If Transact IsNot Nothing Then Transact.Rollback()
            Result = False
            Throw ex
        Finally
            SqlConnection1.Close()
            SqlConnection1.Dispose()
            Command.Dispose()
            If Transact IsNot Nothing Then Transact.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns the FlowerOrderId for a POId, or 0 when no order matches or the column is NULL; with
    ''' several matches the first row returned is used. It opens its own connection, outside any
    ''' caller's transaction.
    ''' </summary>
    Private Function GetFlowerOrderId(ByVal POId As String) As Integer
        Dim strSQL As String = "SELECT FlowerOrderId FROM dbo.tblFlowerOrders WHERE POId = @POId"

        Using SqlConnection1 As New SqlConnection(ConnString)
            Using Command As New SqlCommand(strSQL, SqlConnection1)
                Command.CommandType = CommandType.Text
                Command.Parameters.AddWithValue("@POId", POId.ToString())
                SqlConnection1.Open()
                Dim Value As Object = Command.ExecuteScalar()
                If Value Is Nothing OrElse IsDBNull(Value) Then
                    Return 0
                End If
                Return CInt(Value)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Looks up the accounting code of the party on a shipment's monetary adjustment of a given
    ''' type: a vendor code when BusinessType is "Vendor", otherwise a carrier code, in both cases
    ''' for the code type whose Code is 'GP'. Returns Nothing when no code row matches; errors roll
    ''' back and are rethrown.
    ''' </summary>
    Public Function GetGreatPlainsVendorCode(FlowerOrderShipmentId As Integer, MonetaryAdjustmentTypeId As Integer) As String
        Dim SqlConnection1 As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Transact As SqlTransaction
        Dim cmdText As String
        Dim Result As String
        Dim ii As Integer = 0
        Dim dt As New DataTable

        Try
            SqlConnection1.Open()
            Transact = SqlConnection1.BeginTransaction()
            Command.Connection = SqlConnection1
            Command.Transaction = Transact

            cmdText = " SELECT * FROM tblFlowerOrderShipmentsMonetaryAdjustments WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString()
            cmdText = cmdText + " AND MonetaryAdjustmentTypeId = " + MonetaryAdjustmentTypeId.ToString()

            ' With several matching adjustments the loop keeps the last row's values; with none,
            ' BusinessType stays Nothing and VendorId 0, which sends the lookup to the carrier
            ' branch with id 0.
            dt = GetDataTable(cmdText)
            Dim VendorId As Integer
            Dim BusinessType As String

            For Each dr As DataRow In dt.Rows
                VendorId = dr("VendorId")
                BusinessType = dr("BusinessType").ToString().Trim()
            Next

            Dim CodeTypeId As Integer

            cmdText = " SELECT CodeTypeId FROM tblCodeTypes WHERE Code = 'GP'"
            Command.CommandText = cmdText
            ' The code type is looked up by its Code on every call rather than held as a fixed id.
            CodeTypeId = Command.ExecuteScalar()

            If BusinessType = "Vendor" Then
                cmdText = " SELECT Code FROM tblVendorCodes WHERE VendorId = " & VendorId.ToString() & " AND CodeTypeId = " & CodeTypeId.ToString()
                Command.CommandText = cmdText
                Result = Command.ExecuteScalar()
            Else
                ' The adjustment's VendorId is used as the CarrierId here; any BusinessType other
                ' than "Vendor" takes this branch.
                cmdText = " SELECT Code FROM tblCarrierCodes WHERE CarrierId = " & VendorId.ToString() & " AND CodeTypeId = " & CodeTypeId.ToString()
                Command.CommandText = cmdText
                Result = Command.ExecuteScalar()
            End If

            ' Only reads ran under the transaction, so Commit changes no data.
            Transact.Commit()
        Catch ex As Exception
            Result = ""
            If Transact IsNot Nothing Then Transact.Rollback()
            Throw ex
        Finally
            SqlConnection1.Close()
            SqlConnection1.Dispose()
            Command.Dispose()
            If Transact IsNot Nothing Then Transact.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Builds one label script per row of the shipment label table and returns them joined with no
    ''' separator. For each row the template named PDFDocumentName is fetched, then each
    ''' angle-bracket token is replaced by a value from the row. The table must contain every column
    ''' read here, Pack excepted, or the lookup throws. An empty table returns Nothing, since Result
    ''' is only ever built by concatenation.
    ''' </summary>
    Public Function GetBoxLabelTypes(ByVal dtFlowerOrderShipmentLabelDocument As DataTable, ByVal PDFDocumentName As String) As String
        Dim script As String
        Dim StandarCodeName As String
        Dim Result As String
        For Each dr As DataRow In dtFlowerOrderShipmentLabelDocument.Rows
            ' One query per row for the same template; when it returns nothing, the row adds an
            ' empty string and no tokens are filled and no vendor lookup runs.
            script = GetShippingLabelPrinterModelScripts(PDFDocumentName)
            If Not String.IsNullOrEmpty(script) Then
                ' Each token includes its closing bracket, so <AWBNumber> does not match inside
                ' <AWBNumbers> and <HomeAWB> does not match inside <HomeAWBNumbers>; the order of
                ' these replacements therefore does not matter.
                script = script.Replace("<ProductName>", dr("ProductName").ToString())
                script = script.Replace("<ProductCode>", dr("ProductCode").ToString())
                script = script.Replace("<Footer>", dr("Footer").ToString())
                script = script.Replace("<GeneralInformation>", dr("GeneralInformation").ToString())
                script = script.Replace("<Header>", dr("Header").ToString())
                script = script.Replace("<InformationOFConsecutiveNumber>", dr("InformationOFConsecutiveNumber").ToString())
                script = script.Replace("<PurchaseOrderBoxId>", dr("PurchaseOrderBoxId").ToString())
                script = script.Replace("<RackNumber>", dr("RackNumber").ToString())
                script = script.Replace("<AWBNumber>", dr("AWBNumber").ToString())
                script = script.Replace("<AWBNumbers>", dr("AWBNumbers").ToString())
                script = script.Replace("<ShortAWBNumber>", dr("ShortAWBNumber").ToString())
                script = script.Replace("<HomeAWBNumbers>", dr("HomeAWBNumbers").ToString())
                script = script.Replace("<ShortHomeAWBNumber>", dr("ShortHomeAWBNumber").ToString())
                ' Fetched per row from the row's VendorId; an empty result blanks the
                ' <VendorStandarCodeName> token.
                StandarCodeName = GetVendorStandarCodeName(CInt(dr("VendorId")))
                If Not String.IsNullOrEmpty(StandarCodeName) Then
                    ' A non-empty name needs at least three characters for Substring(0, 3). One
                    ' not starting with MID gets the prefix: "ABC12" becomes "MID -ABC12", while
                    ' "MID 55" is kept as it is; Trim then removes outer spaces only.
                    If StandarCodeName.Substring(0, 3) <> "MID" Then
                        Dim sb As New StringBuilder()
                        sb.Append("MID -").Append(StandarCodeName)
                        StandarCodeName = sb.ToString()
                    End If
                    script = script.Replace("<VendorStandarCodeName>", StandarCodeName.Trim())
                Else
                    script = script.Replace("<VendorStandarCodeName>", String.Empty)
                End If
                script = script.Replace("<HomeAWB>", dr("HomeAWB").ToString())
                ' Pack is optional: without that column the <Pack> token stays in the script
                ' unchanged.
                If dtFlowerOrderShipmentLabelDocument.Columns.Contains("Pack") Then
                    script = script.Replace("<Pack>", dr("Pack").ToString())
                End If
                script = script.Replace("<BunchesPerBox>", dr("BunchesPerBox").ToString())
                script = script.Replace("<POId>", dr("POId").ToString())
                script = script.Replace("<BoxCode>", dr("BoxCode").ToString())
                script = script.Replace("<VendorCode>", dr("VendorCodeComplete").ToString())
                script = script.Replace("<CustomerCode>", dr("CustomerCode").ToString())
                ' A DBNull InvoiceId prints as an empty string, so <OrderId> falls back to the
                ' standing-order id.
                If Not String.IsNullOrEmpty(dr("InvoiceId").ToString()) Then
                    script = script.Replace("<OrderId>", dr("InvoiceId").ToString())
                Else
                    script = script.Replace("<OrderId>", dr("FlowerPurchaseStandingOrderId").ToString())
                End If
            End If
            ' & treats Nothing as an empty string, so the first row starts the result even though
            ' Result was never assigned.
            Result = Result & script
            script = String.Empty
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Same label filling as GetBoxLabelTypes, restricted to rows whose PurchaseOrderBoxId, as a
    ''' string, is in InventoryItemsIdentifier; it also fills an optional &lt;LocationCode&gt;
    ''' token. Matching is an exact string comparison, so "0012" does not select a box whose id
    ''' prints as "12". No matching row, or an empty table, returns Nothing.
    ''' </summary>
    Public Function GetBoxLabelTypesForSpecificItems(ByVal dtFlowerOrderShipmentLabelDocument As DataTable, ByVal PDFDocumentName As String, ByVal InventoryItemsIdentifier As List(Of String)) As String
        Dim script As String
        Dim StandarCodeName As String
        Dim Result As String
        ' One builder serves all rows and is cleared before each use, so a prefix from an earlier
        ' row cannot carry into the next.
        Dim sb As New StringBuilder()

        For Each dr As DataRow In dtFlowerOrderShipmentLabelDocument.Rows

            If InventoryItemsIdentifier.Contains(dr("PurchaseOrderBoxId").ToString()) Then

                script = GetShippingLabelPrinterModelScripts(PDFDocumentName)
                If Not String.IsNullOrEmpty(script) Then
                    script = script.Replace("<ProductName>", dr("ProductName").ToString())
                    script = script.Replace("<ProductCode>", dr("ProductCode").ToString())
                    script = script.Replace("<Footer>", dr("Footer").ToString())
                    script = script.Replace("<GeneralInformation>", dr("GeneralInformation").ToString())
                    script = script.Replace("<Header>", dr("Header").ToString())
                    script = script.Replace("<InformationOFConsecutiveNumber>", dr("InformationOFConsecutiveNumber").ToString())
                    script = script.Replace("<PurchaseOrderBoxId>", dr("PurchaseOrderBoxId").ToString())
                    script = script.Replace("<RackNumber>", dr("RackNumber").ToString())
                    script = script.Replace("<AWBNumber>", dr("AWBNumber").ToString())
                    script = script.Replace("<AWBNumbers>", dr("AWBNumbers").ToString())
                    script = script.Replace("<ShortAWBNumber>", dr("ShortAWBNumber").ToString())
                    script = script.Replace("<HomeAWBNumbers>", dr("HomeAWBNumbers").ToString())
                    script = script.Replace("<ShortHomeAWBNumber>", dr("ShortHomeAWBNumber").ToString())
                    StandarCodeName = GetVendorStandarCodeName(CInt(dr("VendorId")))
                    If Not String.IsNullOrEmpty(StandarCodeName) Then
                        If StandarCodeName.Substring(0, 3) <> "MID" Then

                            sb.Clear()
                            sb.Append("MID -" + StandarCodeName)
                            StandarCodeName = sb.ToString()
                        End If
                        script = script.Replace("<VendorStandarCodeName>", StandarCodeName.Trim())
                    Else
                        script = script.Replace("<VendorStandarCodeName>", String.Empty)
                    End If
                    script = script.Replace("<HomeAWB>", dr("HomeAWB").ToString())
                    If dtFlowerOrderShipmentLabelDocument.Columns.Contains("Pack") Then
                        script = script.Replace("<Pack>", dr("Pack").ToString())
                    End If
                    script = script.Replace("<BunchesPerBox>", dr("BunchesPerBox").ToString())
                    script = script.Replace("<POId>", dr("POId").ToString())
                    script = script.Replace("<BoxCode>", dr("BoxCode").ToString())
                    script = script.Replace("<VendorCode>", dr("VendorCodeComplete").ToString())
                    script = script.Replace("<CustomerCode>", dr("CustomerCode").ToString())

                    ' LocationCode is filled only when the table has that column; otherwise the
                    ' token stays in the script.
                    If dtFlowerOrderShipmentLabelDocument.Columns.Contains("LocationCode") Then
                        script = script.Replace("<LocationCode>", dr("LocationCode").ToString())
                    End If

                    If Not String.IsNullOrEmpty(dr("InvoiceId").ToString()) Then
                        script = script.Replace("<OrderId>", dr("InvoiceId").ToString())
                    Else
                        script = script.Replace("<OrderId>", dr("FlowerPurchaseStandingOrderId").ToString())
                    End If
                End If

                ' Rows filtered out add nothing to the result, not even an empty string.
                Result = Result & script
                script = String.Empty
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Returns the Script of the first row in qryShippingLabelPrinterModelScripts whose Name equals
    ''' the trimmed PDFDocumentName, or Nothing when no row matches; the label builders test the
    ''' result with String.IsNullOrEmpty. Query errors are rethrown after the connection is closed.
    ''' </summary>
    Public Function GetShippingLabelPrinterModelScripts(ByVal PDFDocumentName As String) As String
        Dim SqlConnection1 As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim ScriptString2 As String = String.Empty
        Dim ScriptString As String
        SqlConnection1.Open()
        Command.Connection = SqlConnection1
        Try
            Command.Parameters.Clear()
            ScriptString = "SELECT Script FROM qryShippingLabelPrinterModelScripts WHERE Name = @Name"
            Command.CommandText = ScriptString
            Command.Parameters.AddWithValue("@Name", PDFDocumentName.Trim())
            ScriptString2 = Command.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            SqlConnection1.Close()
            SqlConnection1.Dispose()
            Command.Dispose()
        End Try
        Return ScriptString2
    End Function

    ''' <summary>
    ''' Same lookup narrowed to one printer model. An error while executing the query is caught and
    ''' not rethrown, so the caller receives String.Empty; a name with no row for that model yields
    ''' Nothing.
    ''' </summary>
    Public Function GetShippingLabelPrinterModelScripts(ByVal PDFDocumentName As String, SelectedPritingModelId As Integer) As String
        Dim SqlConnection1 As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim ScriptString2 As String = String.Empty
        Dim ScriptString As String

        ' The name is bound through @Name; the printer model id is an Integer, so its concatenated
        ' text is digits only.
        ScriptString = "SELECT Script FROM qryShippingLabelPrinterModelScripts WHERE Name=@Name AND PrinterModelId =" + SelectedPritingModelId.ToString()
        SqlConnection1.Open()
        Command.Connection = SqlConnection1
        Command.CommandType = CommandType.Text
        Command.CommandText = ScriptString
        Command.Parameters.AddWithValue("@Name", PDFDocumentName.Trim())

        Try

            ScriptString2 = Command.ExecuteScalar
        Catch ex As Exception

        Finally
            SqlConnection1.Close()
            SqlConnection1.Dispose()
            Command.Dispose()
        End Try
        Return ScriptString2
    End Function


End Class
