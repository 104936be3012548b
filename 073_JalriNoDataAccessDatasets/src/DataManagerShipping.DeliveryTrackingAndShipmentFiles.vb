' Reads and writes shipping data: store-order delivery tracking, shipment files that split an
' order shipment's boxes into numbered batches, box trace lookups, shipment queries by day range
' or id, and storage-zone label text. Most methods build a SQL string and pass it to the inherited
' GetDataTable or GetScalar. The write methods SaveShipmentFile, UpdateBoxesPerFile and
' UpdateExternalSequenceNumber open their own connection on MyConnectionString.
' GetNewOrderShipmentFile returns the remaining boxes per shipment line with the columns
' SaveShipmentFile reads, and GetOrderShipmentFileLinesDataTable, GetShipmentFiles and
' GetMaxShipmentFiles read saved files back. GetStorageZoneLabelPrinterText builds the label that
' PrintStorageZoneLabel sends.
Imports System.Math
Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO
Imports System.Web
Imports JalriNo.Enums
Imports JalriNo.Common
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports wsGradingSoftware

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

#Region "Grower"

#Region "Delivery Tracking"

    ''' <summary>
    ''' Returns the store-order ids in the tracking report view for one company. An empty
    ''' AccountNumber or VendorCode drops that filter. AccountNumber matches anywhere in the column,
    ''' while VendorCode must equal the right-trimmed column exactly.
    ''' </summary>
    Public Function GetDeliveryTrackingReportStoreOrdersByAccountNumber(ByVal CompanyId As Integer, ByVal AccountNumber As String, VendorCode As String) As List(Of Integer)

        Dim Ids As New List(Of Integer)

        ' Single quotes are doubled before the values go into the literals, so an AccountNumber of
        ' O'Brien becomes LIKE '%O''Brien%'.
        Dim sql As String = "SELECT DISTINCT StoreOrderId FROM qryPackageDeliveryLinesTrackingReport WHERE CompanyId = " & CompanyId.ToString & IIf(AccountNumber <> "", " AND AccountNumber LIKE '%" & Replace(AccountNumber, "'", "''") & "%'", "") & IIf(VendorCode <> "", " AND RTRIM(VendorCode) = '" & Replace(VendorCode, "'", "''") & "'", "") & " ORDER BY StoreOrderId ASC "
        Dim dt As DataTable = GetDataTable(sql)
        For Each dr As DataRow In dt.Rows
            ' The query is already DISTINCT and sorted, so this check only guards against repeats,
            ' and the list keeps ascending id order.
            If Not Ids.Contains(dr("StoreOrderId")) Then
                Ids.Add(dr("StoreOrderId"))
            End If
        Next

        Return Ids

    End Function

    ''' <summary>
    ''' Returns the store-order lines of one customer that are due within the inclusive day range
    ''' and have at least one box. The dates are written as yyyyMMdd with the invariant culture, so
    ''' the literal does not depend on the server culture. Passing the same day twice covers that
    ''' day from 00:00 to 23:59.
    ''' </summary>
    Public Function GetStoreOrderDeliveryTrackingReport(ByVal CustomerId As Integer, ByVal DueDateFrom As Date, ByVal DueDateTo As Date, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim SQL As String = " SELECT * FROM qryStoreOrderLines " & _
        " WHERE CustomerId = " & CustomerId.ToString & _
        " AND DueDate BETWEEN '" & DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " & _
        " AND '" & DueDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' " & _
        " AND Boxes > 0 "

        ' With no sort column, the result falls back to ascending StoreOrderId.
        If String.IsNullOrEmpty(SortBy) Then
            SQL &= " ORDER BY StoreOrderId ASC "
        Else
            ' Only DESC, ignoring case and surrounding spaces, gives a descending sort. Anything
            ' else, including Nothing, gives ASC, so SortMode itself never reaches the SQL text.
            Dim SortDirection As String = If(String.Equals(If(SortMode, "").Trim(), "DESC", StringComparison.OrdinalIgnoreCase), "DESC", "ASC")
            ' QuoteIdentifier wraps the name in brackets and doubles any closing bracket, so
            ' SortBy is always read as one column name. A name that is not in the view makes the
            ' query fail when it runs.
            Using Builder As New SqlCommandBuilder()
                SQL &= " ORDER BY " & Builder.QuoteIdentifier(SortBy.Trim()) & " " & SortDirection
            End Using
        End If

        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' Lists the distinct tracking numbers recorded for one line of a store order, in ascending
    ''' order.
    ''' </summary>
    Public Function GetStoreOrderTrackingNumbers(ByVal StoreOrderId As Integer, ByVal OrderLineId As Integer) As DataTable
        Dim SQL As String = " SELECT DISTINCT TrackingNumber FROM qryPackageDeliveryLines " & _
        " WHERE StoreOrderId = " & StoreOrderId.ToString & _
        " AND OrderLineId = " & OrderLineId.ToString & _
        " ORDER BY TrackingNumber ASC "
        Return GetDataTable(SQL)
    End Function

#End Region

#Region "File Shipment"

    ''' <summary>
    ''' Saves one shipment file inside one transaction: a header in tblOrderShipmentFiles and one
    ''' tblOrderShipmentFileLines row per input row. It returns the new file id, or -1 after a
    ''' rollback on any error. OrderShipmentId is taken from the first row only. An empty table
    ''' makes Rows(0) throw inside the Try, so the method returns -1.
    ''' </summary>
    Public Function SaveShipmentFile(ByVal dtOrderShipmentFile As DataTable, ByVal UserName As String, ByVal FileName As String) As Integer
        Dim con As New SqlConnection(MyConnectionString)
        Dim cmd As New SqlCommand()
        Dim transaction As SqlTransaction
        Dim Result As Boolean = True
        Dim OrderShipmentFileId As Integer
        Try
            con.Open()
            cmd.Connection = con
            transaction = con.BeginTransaction()
            cmd.Transaction = transaction
            cmd.CommandType = CommandType.Text

            ' The next SequenceNumber is requested for the shipment named by the first row's
            ' OrderShipmentId.
            Dim NextSequence As Integer = GetNextID("tblOrderShipmentFiles", "SequenceNumber", "OrderShipmentId", dtOrderShipmentFile.Rows(0).Item("OrderShipmentId"))
            Dim SQL As String = " INSERT INTO tblOrderShipmentFiles " & _
                  " (SequenceNumber,OrderShipmentId,DateCreated,CreatedBy,Name) VALUES(" & _
                  NextSequence.ToString & "," & dtOrderShipmentFile.Rows(0).Item("OrderShipmentId").ToString & _
                     ",GetDate(),@CreatedBy,@Name)"
            cmd.CommandText = SQL
            ' Only the user name and the file name go through parameters; the numeric values are
            ' written into the text.
            cmd.Parameters.AddWithValue("@CreatedBy", UserName.ToString)
            cmd.Parameters.AddWithValue("@Name", FileName.ToString)
            cmd.ExecuteNonQuery()
            ' The parameters are cleared so that the identity query and the line inserts run
            ' without them.
            cmd.Parameters.Clear()

            ' @@IDENTITY returns the last identity value generated on this connection, and that
            ' value is read as the new header's id for the line inserts.
            cmd.CommandText = " SELECT @@IDENTITY "
            OrderShipmentFileId = Integer.Parse(CStr(cmd.ExecuteScalar()))

            For Each dr As DataRow In dtOrderShipmentFile.Rows
                SQL = " INSERT INTO tblOrderShipmentFileLines (OrderShipmentFileId, OrderShipmentLineId, Boxes, FullBoxes) " & _
                " VALUES(" & OrderShipmentFileId.ToString & "," & dr("OrderShipmentLineId").ToString & "," & dr("BoxesToShip").ToString & "," & Convert.ToString(dr("FullBoxesToShip"), System.Globalization.CultureInfo.InvariantCulture) & ")"
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()
            Next

            transaction.Commit()
        Catch ex As Exception
            ' The rollback removes the header and any lines already inserted, so a failure part
            ' way through leaves no partial file behind.
            If transaction IsNot Nothing Then transaction.Rollback()
            OrderShipmentFileId = -1
        Finally
            con.Close()
            con.Dispose()
            cmd.Dispose()
            If transaction IsNot Nothing Then transaction.Dispose()
        End Try
        Return OrderShipmentFileId
    End Function

    ''' <summary>
    ''' Totals the boxes and full boxes of each shipment line across all files of one shipment. For
    ''' example, a line with 3 boxes in file 1 and 2 in file 2 yields 5.
    ''' </summary>
    Public Function GetOrderShipmentFileLinesDataTable(ByVal OrderShipmentId As Integer) As DataTable

        Dim SQL As String = "SELECT OrderShipmentLineId, " & _
        "SUM(Boxes) AS Boxes, " & _
        "SUM(FullBoxes) AS FullBoxes " & _
        "  FROM tblOrderShipmentFileLines " & _
        " WHERE OrderShipmentFileId IN " & _
        "(SELECT OrderShipmentFileId FROM tblOrderShipmentFiles " & _
        " WHERE OrderShipmentId= " & OrderShipmentId.ToString & ")" & _
        " GROUP BY OrderShipmentLineId  " & _
        " ORDER BY OrderShipmentLineId ASC"
        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' Returns all file headers of the shipment. The subquery on tblOrderShipments only makes the
    ''' result empty when the shipment row itself does not exist.
    ''' </summary>
    Public Function GetSecuenseNumberFileDataTable(ByVal OrderShipmentId As Integer) As DataTable
        Dim SQL As String = " SELECT * FROM tblOrderShipmentFiles WHERE OrderShipmentId IN " & _
            " (SELECT OrderShipmentId FROM tblOrderShipments WHERE OrderShipmentId=" & OrderShipmentId.ToString & ")"
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns every file line of the shipment joined with its line's order, customer and product
    ''' columns. The rows are ordered by line and then by file sequence, so each line's files appear
    ''' together.
    ''' </summary>
    Public Function GetShipmentFiles(ByVal OrderShipmentId As Integer) As DataTable

        Dim SQL As String = " SELECT *, qryOrderShipmentLines.OrderId, qryOrderShipmentLines.DueDate, qryOrderShipmentLines.Customer, " & _
        "qryOrderShipmentLines.PONumber, qryOrderShipmentLines.ExternalSequenceNumber, qryOrderShipmentLines.VendorCode, " & _
        " qryOrderShipmentLines.ProductName, qryOrderShipmentLines.ProductCode, qryOrderShipmentLines.BoxCode, qryOrderShipmentLines.Pack " & _
        " FROM qryOrderShipmentFileLines INNER JOIN qryOrderShipmentLines ON qryOrderShipmentFileLines.OrderShipmentLineId = qryOrderShipmentLines.OrderShipmentLineId " & _
        " WHERE qryOrderShipmentFileLines.OrderShipmentId = " & OrderShipmentId.ToString & _
        " ORDER BY qryOrderShipmentFileLines.OrderShipmentLineId, qryOrderShipmentFileLines.FileSequenceNumber "

        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' Uses the same join but keeps only one file sequence number. There is no ORDER BY, so the
    ''' server decides the row order.
    ''' </summary>
    Public Function GetShipmentFiles(ByVal OrderShipmentId As Integer, ByVal SequenceNumber As Integer) As DataTable

        Dim SQL As String = " SELECT *, qryOrderShipmentLines.OrderId, qryOrderShipmentLines.DueDate, qryOrderShipmentLines.Customer, " & _
        " qryOrderShipmentLines.PONumber, qryOrderShipmentLines.ExternalSequenceNumber, qryOrderShipmentLines.VendorCode, " & _
        " qryOrderShipmentLines.ProductName, qryOrderShipmentLines.ProductCode, qryOrderShipmentLines.BoxCode, qryOrderShipmentLines.Pack " & _
        " FROM qryOrderShipmentFileLines INNER JOIN qryOrderShipmentLines ON qryOrderShipmentFileLines.OrderShipmentLineId = qryOrderShipmentLines.OrderShipmentLineId " & _
        " WHERE qryOrderShipmentFileLines.OrderShipmentId = " & OrderShipmentId.ToString & _
        " AND  FileSequenceNumber = " & SequenceNumber.ToString

        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' Returns the highest file sequence number among the shipment's file lines, or -1 when there
    ''' are none.
    ''' </summary>
    Public Function GetMaxShipmentFiles(ByVal OrderShipmentId As Integer) As Integer

        Dim SQL As String = _
        " Select MAX(SequenceNumber) AS MaxFileSequenceNumber FROM qryOrderShipmentFileLines " & _
        " WHERE qryOrderShipmentFileLines.OrderShipmentId = " & OrderShipmentId.ToString

        Dim dt As DataTable = GetDataTable(SQL)

        Dim MaxFileSequenceNumber As Integer
            ' MAX with no matching rows still returns one row holding NULL, so Rows(0) exists and
            ' the NULL is what signals an empty shipment.
            If dt.Rows(0).Item("MaxFileSequenceNumber") Is DBNull.Value Then
            MaxFileSequenceNumber = -1
            Else
            MaxFileSequenceNumber = CInt(dt.Rows(0).Item("MaxFileSequenceNumber"))
            End If

        Return MaxFileSequenceNumber

    End Function

    ''' <summary>
    ''' Returns the file lines that refer to one shipment line, ordered by shipment.
    ''' </summary>
    Public Function GetShipmentFileLinesByOrderShipmentLineId(ByVal OrderShipmentLineId As Integer) As DataTable
        Dim SQL As String = " SELECT * FROM qryOrderShipmentFileLines WHERE OrderShipmentLineId = " & OrderShipmentLineId.ToString & " ORDER BY OrderShipmentId "
        Return Me.GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' For a Bouquetera company with partializations allowed, the shipment line is joined to its
    ''' planning orders. That gives one row per partialization, with Boxes taken from the planning
    ''' row when one exists and from the shipment line otherwise. A missing planning line defaults
    ''' to -1 and a missing partialization to 1. Other companies get the single line with empty
    ''' placeholder columns.
    ''' </summary>
    Public Function GetShipmentLinesByOrderShipmentLineId(ByVal OrderShipmentLineId As Integer, ByVal companyTypeId As Integer, ByVal AllowPartializationsOnShipments As Boolean) As DataTable
        Dim SQL As String

        If (companyTypeId = CompanyType.Bouquetera AndAlso AllowPartializationsOnShipments) Then
            SQL = " SELECT  T1.* "
            ' This column is also named Boxes, beside T1.Boxes, and a DataTable renames the second
            ' column to Boxes1. The other branch adds NULL AS Boxes1 so that both branches yield
            ' the same column names.
            SQL &= ",CASE WHEN T2.ShipmentPlanningOrderId IS NULL THEN T1.Boxes ELSE T2.Boxes END Boxes "
            SQL &= ",ISNULL(T2.ProductionPlanningOrderLineId, -1) AS ProductionPlanningOrderLineId "
            SQL &= ",ISNULL(T2.Partialization, 1) AS Partialization  "
            SQL &= " FROM qryOrderShipmentLines T1 "
            SQL &= " LEFT JOIN [tblShipmentPlanningOrders] T2 ON T1.OrderShipmentLineId = T2.OrderShipmentLineid "
            SQL &= " WHERE T1.OrderShipmentLineId = " & OrderShipmentLineId.ToString
            SQL &= " ORDER BY T1.OrderShipmentId, T2.Partialization "
        Else
            SQL = " SELECT * , '' AS ProductionPlanningOrderLineId,'' AS Partialization, NULL AS Boxes1 FROM qryOrderShipmentLines WHERE OrderShipmentLineId = " & OrderShipmentLineId.ToString & " ORDER BY OrderShipmentId "
        End If


        Return Me.GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' Updates the boxes of one shipment file line inside a transaction, through one of two stored
    ''' procedures. It returns True after the commit and False after a rollback on any error.
    ''' </summary>
    Public Function UpdateBoxesPerFile(ByVal OrderShipmentLineId As Integer, ByVal OrderShipmentFileLineId As Integer, ByVal Boxes As Integer,
                                       ByVal FullBoxes As Decimal, ByVal ProductionPlanningOrderLineId As String, ByVal user As String) As Boolean

        Dim Result As Boolean = False
        Dim con As New SqlConnection(MyConnectionString)
        Dim cmd As New SqlCommand()
        Dim tran As SqlTransaction
        Try
            con.Open()
            tran = con.BeginTransaction()
            cmd.Connection = con
            cmd.Transaction = tran

            Dim valPlanningOrderLineId As Integer
            ' TryParse leaves 0 for empty or non-numeric text, such as the '' placeholder from
            ' GetShipmentLinesByOrderShipmentLineId, and 0 selects the non-planning procedure. Any
            ' other integer selects the planning procedure.
            Integer.TryParse(ProductionPlanningOrderLineId, valPlanningOrderLineId)

            If valPlanningOrderLineId <> 0 Then 'Update Boxes between planning and shipment order
                cmd.Parameters.Clear()
                cmd.CommandType = CommandType.StoredProcedure
                ' The planning procedure receives the boxes and the user name but not FullBoxes.
                cmd.CommandText = "UpdateBoxesPlanningInShipmentPerFile"
                cmd.Parameters.AddWithValue("@Boxes", Boxes)
                cmd.Parameters.AddWithValue("@OrderShipmentLineId", OrderShipmentLineId)
                cmd.Parameters.AddWithValue("@PlanningOrderLineId", valPlanningOrderLineId)
                cmd.Parameters.AddWithValue("@UserName", user)
                cmd.Parameters.AddWithValue("@FileLineId", OrderShipmentFileLineId)
                cmd.ExecuteNonQuery()
            Else 'Not between planning and shipment order
                cmd.Parameters.Clear()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "UpdateBoxesInShipmentPerFile"
                cmd.Parameters.AddWithValue("@TotalBoxes", Boxes)
                cmd.Parameters.AddWithValue("@TotalFullBoxes", FullBoxes)
                cmd.Parameters.AddWithValue("@OrderShipmentLineId", OrderShipmentLineId)
                cmd.Parameters.AddWithValue("@FileLineId", OrderShipmentFileLineId)
                cmd.ExecuteNonQuery()
            End If

            tran.Commit()
            Result = True
        Catch ex As Exception
            Result = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            con.Close()
            con.Dispose()
            cmd.Dispose()
            If tran IsNot Nothing Then tran.Dispose()
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Runs on the caller's command, so it uses that command's connection and transaction and
    ''' overwrites its CommandText. When no line matches, ExecuteScalar gives Nothing and CInt turns
    ''' it into 0.
    ''' </summary>
    Public Function GetOrderShipmentId(ByVal OrderShipmentLineId As Integer, ByRef Command As SqlClient.SqlCommand) As Integer
        Dim SQL As String = "SELECT OrderShipmentId FROM tblOrderShipmentlines WHERE OrderShipmentLineId = " & OrderShipmentLineId.ToString
        Try
            Command.CommandText = SQL
            Dim OrderShipmentId As Integer = CInt(Command.ExecuteScalar)
            Return OrderShipmentId
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the shipments dated from 00:00 on DateFrom to 23:59 on DateTo. Both strings are
    ''' trimmed, their quotes are doubled, and they must be date text that the server can parse.
    ''' </summary>
    Public Function GetOrderShipmentByShipmentDay(ByVal DateFrom As String, ByRef DateTo As String) As DataTable
        Dim SQL As String = "SELECT * FROM tblOrderShipments "
        SQL &= " WHERE ShipmentDate>='" & DateFrom.Trim.Replace("'", "''") & " 00:00' AND ShipmentDate<='" & DateTo.Trim.Replace("'", "''") & " 23:59'"
        Return Me.GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Works out, for each line of the shipment, the boxes not yet placed in any file: the shipment
    ''' boxes minus the boxes already in files. LEFT JOIN with ISNULL counts a line that has no file
    ''' lines as 0. For example, 10 boxes with files of 4 and 3 gives BoxesToShip 3. The HAVING
    ''' clause drops fully covered lines using Boxes only, not FullBoxes.
    ''' </summary>
    Public Function GetNewOrderShipmentFile(ByVal OrderShipmentId As Integer) As DataTable
        Dim SQL As String = " SELECT tblOrderShipmentLines.OrderShipmentId, tblOrderShipmentLines.OrderShipmentLineId, tblOrderShipmentLines.OrderLineId, " & _
            " tblOrderShipmentLines.Boxes AS ShipmentBoxes, SUM(ISNULL(tblOrderShipmentFileLines.Boxes, 0)) AS ShipmentFileBoxes, " & _
            " (tblOrderShipmentLines.Boxes - SUM(ISNULL(tblOrderShipmentFileLines.Boxes, 0))) AS BoxesToShip, " & _
            " (tblOrderShipmentLines.FullBoxes - SUM(ISNULL(tblOrderShipmentFileLines.FullBoxes, 0))) AS FullBoxesToShip " & _
            " FROM tblOrderShipmentLines LEFT OUTER JOIN " & _
            " tblOrderShipmentFileLines " & _
            " ON tblOrderShipmentFileLines.OrderShipmentLineId = tblOrderShipmentLines.OrderShipmentLineId " & _
            " WHERE tblOrderShipmentLines.OrderSHipmentId = " & OrderShipmentId.ToString & " " & _
            " GROUP BY tblOrderShipmentLines.OrderShipmentId, tblOrderShipmentLines.OrderLineId, tblOrderShipmentLines.OrderShipmentLineId, " & _
            " tblOrderShipmentLines.Boxes, tblOrderShipmentLines.FullBoxes " & _
        " HAVING (tblOrderShipmentLines.Boxes - SUM(ISNULL(tblOrderShipmentFileLines.Boxes, 0))) > 0"
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns the highest file sequence number of the shipment. With no files, MAX yields NULL and
    ''' CInt of DBNull throws, whereas GetMaxShipmentFiles returns -1 in that case.
    ''' </summary>
    Public Function GetSequenceNumber(ByVal OrderShipmentId As Integer) As Integer
        Dim SQL As String = " SELECT MAX(SequenceNumber) AS SequenceNumber FROM tblOrderShipmentFiles WHERE OrderShipmentId = " & OrderShipmentId.ToString & ""
        Dim sequenceNumber As Integer
        Dim DT As DataTable = GetDataTable(SQL)
        sequenceNumber = CInt(DT.Rows(0).Item("SequenceNumber"))
        Return sequenceNumber
    End Function

#End Region

#Region "Tracing Report"
    ''' <summary>
    ''' Traces a box through its reserving record to its work order. It returns the production
    ''' group, or -1 when there is none, and EmployeesAddedByBatch. The inner joins give no row when
    ''' the box has no reservation or the reservation's work order line or work order is missing.
    ''' </summary>
    Public Function IsBoxDefinedInFinalProductInventoryReserving(ByVal BoxId As Long) As DataTable
        Dim SQL As String = "SELECT Tv2.ProductionWorkOrderId,ISNULL(Tv3.ProductionGroupId,-1) AS ProductionGroupId," & _
                            "Tv3.EmployeesAddedByBatch " & _
                            "  FROM tblFinalProductInventoryBoxesReserving Tv1 " & _
                            " INNER JOIN tblProductionWorkOrderLines Tv2 ON Tv1.WorkOrderLineId = Tv2.ProductionWorkOrderLineId  " & _
                            " INNER JOIN tblProductionWorkOrders Tv3 ON Tv2.ProductionWorkOrderId = Tv3.ProductionWorkOrderId  " & _
                            " WHERE BoxId = " & BoxId.ToString

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns how many inventory rows hold the box; any value above zero means the box is in the
    ''' final product inventory.
    ''' </summary>
    Public Function IsBoxDefinedInFinalProductInventory(ByVal BoxId As Long) As Integer
        Dim SQL As String = "SELECT COUNT(BoxId) FROM tblFinalProductInventory WHERE BoxId = " & BoxId.ToString
        IsBoxDefinedInFinalProductInventory = GetScalar(SQL)
    End Function

#End Region

    ''' <summary>
    ''' Returns the shipping label rows flagged active.
    ''' </summary>
    Public Function GethShippingLabelsActive() As DataTable

        Dim SQL As String = "SELECT * FROM tblShippingLabels WHERE active = 1"

        Return GetDataTable(SQL.Trim)

    End Function

#End Region

    ''' <summary>
    ''' Numbers each line of the sale order that has no ExternalSequenceNumber with the order's
    ''' current maximum plus one, starting at 1. The lines are updated one at a time so each update
    ''' sees the previous one. For example, lines numbered 1 and 2 plus two unnumbered lines get 3
    ''' and 4, in the order the LineIds are read. Lines that already have a number are left
    ''' unchanged.
    ''' </summary>
    Public Function UpdateExternalSequenceNumber(ByVal SaleOrderId As Integer)
        Dim con As New SqlClient.SqlConnection(MyConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim sql As String

        con.Open()
        cmd.Connection = con
        Try
            sql = " SELECT LineId FROM tblOrderLines WHERE OrderId = " & SaleOrderId.ToString
            ' The line ids are read through GetDataTable, while the updates run on this method's
            ' own connection.
            Dim dt As DataTable = GetDataTable(sql)
            For Each dr As DataRow In dt.Rows
                sql = " UPDATE tblOrderLines SET ExternalSequenceNumber = (SELECT ISNULL(MAX(ExternalSequenceNumber) + 1,1) FROM tblOrderLines " & _
                    " WHERE OrderId= " & SaleOrderId.ToString.Trim & ") WHERE ExternalSequenceNumber IS NULL AND LineId = " & dr("LineId").ToString.Trim
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next

        Catch ex As Exception
            If cmd.Transaction IsNot Nothing Then
                cmd.Transaction.Rollback()
            End If
            ' The error goes to the caller, and updates that already ran are kept because each one
            ' executes on its own.
            Throw ex
        Finally
            con.Close()
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the shipment lines dated within the day range, ordered by shipment and then by line.
    ''' </summary>
    Public Function GetOrderShipmentLinesByShipmentDate(ByVal DateFrom As String, ByVal DateTo As String) As datatable

        Dim SQL As String = " SELECT * FROM qryOrderShipmentLines "
        SQL &= " WHERE ShipmentDate>='" & DateFrom.Trim.Replace("'", "''") & " 00:00' AND ShipmentDate<='" & DateTo.Trim.Replace("'", "''") & " 23:59'"
        Sql &= " ORDER BY OrderShipmentId, OrderShipmentLineId "

        Return Me.GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' ShipmentIds is a comma-separated list. Each part is trimmed and parsed as a Long, so " 12,
    ''' 7" becomes IN (12,7), and an empty or non-numeric part throws before any query runs. Only
    ''' lines with boxes are returned.
    ''' </summary>
    Public Function GetOrderShipmentLinesByShipmentIds(ByVal ShipmentIds As String) As datatable

        Dim SQL As String = " SELECT * FROM qryOrderShipmentLines "
        Dim Ids As New List(Of String)
        For Each Part As String In ShipmentIds.Split(","c)
            Ids.Add(Long.Parse(Part.Trim(), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        SQL &= " WHERE OrderShipmentId IN (" & String.Join(",", Ids) & ") AND Boxes>0 "
        SQL &= " ORDER BY OrderShipmentId, OrderShipmentLineId "

        Return Me.GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' Reads the serial-number view for shipments dated within the day range and keeps only rows
    ''' with boxes.
    ''' </summary>
    Public Function GetOrderShipmentByDateShipment(ByVal DateFrom As String, ByVal DateTo As String) As datatable
        Dim SQL As String = " SELECT * FROM qryOrderShipmentLinesSerialNumbers "
        SQL &= " WHERE ShipmentDate >='" & DateFrom.Trim.Replace("'", "''") & " 00:00' AND ShipmentDate <='" & DateTo.Trim.Replace("'", "''") & " 23:59'"
        SQL &= " AND Boxes>0 "
        Return Me.GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Looks up a shipment id for the day range and shipment type. ISNULL turns a NULL id in a
    ''' matched row into -1.
    ''' </summary>
    Public Function GetOrderShipmentByDateShipmentId(ByVal DateFrom As String, ByVal DateTo As String, ByVal ShipmentType As Integer) As Integer
        Dim SQL As String = " SELECT ISNULL(OrderShipmentId,-1) FROM tblOrderShipments "
        SQL &= " WHERE ShipmentDate >='" & DateFrom.Trim.Replace("'", "''") & " 00:00' AND ShipmentDate <='" & DateTo.Trim.Replace("'", "''") & " 23:59'"
        SQL &= " AND ShipmentType =  " & ShipmentType.ToString
        Return CInt(GetScalar(SQL))
    End Function


    ''' <summary>
    ''' Builds the printer command text for a storage-zone label: a fixed command sequence with the
    ''' zone name, a start/finish barcode and, for packing zones, a close-pallet barcode. If the
    ''' printer model has a stored template, that template replaces the fixed text completely once
    ''' its placeholders are filled. Each barcode value is a fixed prefix followed by the zone id in
    ''' at least two digits, so zone 5 gives 9999999005.
    ''' </summary>
    Public Function GetStorageZoneLabelPrinterText(ByVal ZoneId As Integer, ByVal ZoneName As String, ByVal IsPackingZone As Boolean, ByVal PrinterModelId As Integer) As String
        Dim Text As String = ""

        ''''''''''Formato anterior de zebra420''''''''''''''
        Text &= Chr(2) & "Kf0040"
        Text &= Chr(2) & "L"
        Text &= "D11" & vbCr
        Text &= "1X1100002400001l03900002" & vbCr
        Text &= "1X1100001100001l03900002" & vbCr
        Text &= "1911S" & "000250000600900120" & ZoneName & vbCr
        Text &= "1911S" & "000200009000700100" & "Start/Finish" & vbCr
        If IsPackingZone Then
            Text &= "1911S" & "000072008000700100" & "Close Pallet" & vbCr
        Else
            Text &= "1911S" & "000072002000700100" & "Not Packing Zone" & vbCr
        End If
        Text &= "1D840450138012099999990" & Format(ZoneId, "#00") & vbCr
        If IsPackingZone Then
            Text &= "1D840450004012099999991" & Format(ZoneId, "#00") & vbCr
        End If
        Text &= "E" & vbCr


        Dim company As DataManagerCompanies = New DataManagerCompanies(MyConnectionString)
        Dim plantlogo As String = ""

        ''''''''''''''nuevo plantilla dinámica de Zebra420''''''''''''''''
        Dim printing As DataManagerPrinting = New DataManagerPrinting(MyConnectionString)
        Dim com As String = ""
        com = printing.GetPackingZoneLabelTemplate(PrinterModelId) 'primero obtengo del BD la plantilla txt que le corresponden al PrinterModelId

        ' When no template is stored for the model, the fixed command text built above is returned
        ' unchanged.
        If Not com = "" Then 'Si no está vacio, es decir si tiene un plantilla txt en el BD,
            Text = "" 'vacio la primer plantilla que coloque arriba, ya que la sobreescribire con la dinámica
             com = com.Replace("<Zone>", ZoneName)  'Escribo el valor de los datos en la plantilla
            com = com.Replace("<Start-Finish>", "99999990" & Format(ZoneId, "#00"))  'Escribo el valor de los datos en la plantilla
            If IsPackingZone Then
                com = com.Replace("<Name2>", "Close Pallet")  'Escribo el valor de los datos en la plantilla
                com = com.Replace("<ClosePallet>", "99999991" & Format(ZoneId, "#00"))  'Escribo el valor de los datos en la plantilla
            Else
                com = com.Replace("<Name2>", "Not Packing Zone")  'Escribo el valor de los datos en la plantilla
                com = com.Replace("<ClosePallet>", "")  'Escribo el valor de los datos en la plantilla
            End If
            Text = com 'La plantilla txt que tenemos en el BD se la asignamos al texto que le vamos a pasar a la impresora

        End If
        Return Text
    End Function

    ''' <summary>
    ''' Sends the label only when the text is not empty; empty text returns False without calling
    ''' PrintLabels.
    ''' </summary>
    Public Function PrintStorageZoneLabel(ByVal Printer As String, ByVal text As String) As Boolean
        Dim Result As Boolean = False
        If text <> "" Then
            Result = PrintLabels(Printer, text)
        End If
        Return Result
    End Function

End Class
