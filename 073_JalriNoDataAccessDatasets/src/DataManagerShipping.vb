' Reads and writes the shipping data for an order: storage zones, boxes stored in a zone for bills
' of lading, shipped-date changes, and bill-of-lading updates. Most queries are built as SQL text
' and run through the inherited GetDataTable and GetScalar. Write methods open their own
' SqlConnection. Free-text values pass through FormatToSQL and caller-supplied sort columns
' through ToOrderBy before they are concatenated. Most write methods catch every exception and
' return False. RegisterShippedDateOnOrderChanges lets exceptions reach the caller.
' AutoBillOfLading runs its reads, two updates and a change-log insert inside one transaction, so
' they commit or roll back together.
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports System.Runtime.InteropServices
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Tools
Imports System.Text
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Integration.Core
Imports JalriNo.GS1.Controller
Imports GenCode128
Imports JalriNo.Products.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Edi.BusinessEntities
Imports GalviNor.Core
Imports GalviNor.Core.Text
Imports GalviNor.Core.Services
Imports JalriNo.Edi.DataAccess

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

    Private Declare Ansi Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As Int32) As Int32

    Private Declare Ansi Function StartDocPrinter Lib "winspool.drv" Alias "StartDocPrinterA" (ByVal hPrinter As IntPtr, ByVal Level As Int32, ByRef pDocInfo As DOC_INFO_1) As Int32

    Private Declare Ansi Function StartPagePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Int32

    Private Declare Ansi Function WritePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr, ByVal pBuf As String, ByVal cdBuf As Int32, ByRef pcWritten As Int32) As Int32

    Private Declare Ansi Function EndDocPrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Int32

    Private Declare Ansi Function EndPagePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Int32

    Private Declare Ansi Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Int32

    ''' <summary>
    ''' Hands the connection string to DataManagerCommon with an empty second argument; every method
    ''' here reads it back through MyBase.ConnectionString.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub
    ''' <summary>
    ''' Turns a value into a SQL literal in place, so callers must pass a local copy they no longer
    ''' need raw. An empty string, or Nothing (which VB compares equal to ""), becomes the bare
    ''' keyword NULL. Any other value is quoted, with each apostrophe turned into a backtick, e.g.
    ''' O'Neil becomes 'O`Neil'.
    ''' </summary>
    Private Sub FormatToSQL(ByRef strVar As String)
        If strVar = "" Then
            strVar = "NULL"
        Else
            strVar = "'" + strVar.Replace("'", "`") + "'"
        End If
    End Sub

    ''' <summary>
    ''' Builds the text placed after ORDER BY. SortBy must match the whole pattern of word
    ''' characters, dots, square brackets, commas and spaces, e.g. "tblOrderLines.Name, BoxId";
    ''' anything else, or an empty value, throws ArgumentException. SortMode may be empty, Nothing,
    ''' ASC or DESC in any case. ("Name", "desc") returns "Name desc", and ("Name", Nothing) returns
    ''' "Name " with a trailing space.
    ''' </summary>
    Private Shared Function ToOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        If String.IsNullOrEmpty(SortBy) OrElse Not System.Text.RegularExpressions.Regex.IsMatch(SortBy, "\A[\w\.\[\], ]+\z") Then
            Throw New ArgumentException("Invalid sort expression.", "SortBy")
        End If
        Dim mode As String = If(SortMode, "").Trim()
        If mode <> "" AndAlso Not mode.Equals("ASC", StringComparison.OrdinalIgnoreCase) AndAlso Not mode.Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Return SortBy + " " + mode
    End Function

    Public Function GetOrderLines(ByVal OrderId As Integer) As DataTable
        Dim Sql As String = ""

        ' The rows are ordered by LineId so callers receive the lines in a stable order.
        Sql = "SELECT * FROM qryShippingOrderLines WHERE OrderId = " + OrderId.ToString()
        Sql += " ORDER BY LineId"
        Return Me.GetDataTable(Sql)
    End Function

#Region "Storage Zones"
    Public Function GetStorageZones(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim Sql As String = ""

        Sql = "SELECT * FROM tblStorageZones WHERE CompanyId = " + CompanyId.ToString()
        Sql += " ORDER BY " + ToOrderBy(SortBy, SortMode)
        Return Me.GetDataTable(Sql)
    End Function

    ''' <summary>
    ''' A ZoneId of -1 skips the zone filter and returns every zone of the company; any other value
    ''' returns at most that zone.
    ''' </summary>
    Public Function GetStorageZone(ByVal CompanyId As Integer, ByVal ZoneId As Integer) As DataTable
        Dim Sql As String = ""

        Sql = "SELECT * FROM tblStorageZones WHERE CompanyId = " + CompanyId.ToString()
        If ZoneId <> -1 Then
            Sql += " AND ZoneId = " + ZoneId.ToString()
        End If
        Return Me.GetDataTable(Sql)
    End Function

    Public Function GetStorageZones(ByVal CompanyId As Integer, ByVal Zones As String) As DataTable
        Dim Sql As String = ""

        Sql = "SELECT * FROM tblStorageZones WHERE CompanyId = " + CompanyId.ToString()
        ' The literal string "-1" means all zones; any other value is passed through ToIdList
        ' before being placed in the IN list.
        If Zones <> "-1" Then
            Sql += " AND ZoneId IN (" + ToIdList(Zones) + ")"
        End If
        Return Me.GetDataTable(Sql)
    End Function

    Public Function GetZoneBoxesByOrders(ByVal CompanyId As Integer, ByVal Zones As String, ByVal OrderIds As String) As DataTable
        Dim Sql As String = ""

        ' Counts boxes per order and per Status, and exposes Status as ZoneId, so the status of a
        ' tracked box is read as the zone holding it. Zones with no boxes for an order produce no
        ' row at all, rather than a row with zero.
        Sql = " SELECT  ISNULL(COUNT(*),0) AS Boxes, OrderId, Status AS ZoneId FROM qryBoxesTracking "
        Sql += " WHERE OrderId IN(" + ToIdList(OrderIds) + ") AND Status IN(" + ToIdList(Zones) + ")"
        Sql += " GROUP BY OrderId, Status"

        Return Me.GetDataTable(Sql)
    End Function

    ''' <summary>
    ''' ZoneId is ByRef: it is overwritten with the value from GetNextID, numbered within the
    ''' company, before the insert runs. The caller therefore sees the new id even when the insert
    ''' then fails and False is returned.
    ''' </summary>
    Public Function InsertStorageZone(ByVal CompanyId As Integer, ByRef ZoneId As Integer, ByVal Name As String, ByVal Capacity As Single, ByVal IsPackingZone As Boolean, ByVal Comments As String) As Boolean
        Dim myConnection As New SqlConnection(MyBase.ConnectionString)
        Dim myCommand As New SqlCommand
        Dim Sql As String
        ' Name and Comments are formatted before the Try, so an empty value is stored as NULL
        ' rather than an empty string.
        FormatToSQL(Name)
        FormatToSQL(Comments)

        Try
            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.Text

            ZoneId = GetNextID("tblStorageZones", "ZoneId", "CompanyId", CompanyId.ToString())

            Sql = "INSERT INTO tblStorageZones (ZoneId, CompanyId, Name, Capacity, IsPackingZone, Comments) VALUES "
            ' CInt of a VB Boolean gives -1 for True and 0 for False, so IsPackingZone is written
            ' as -1 or 0.
            Sql += "(" + ZoneId.ToString + "," + CompanyId.ToString + "," + Name + "," + Capacity.ToString + "," + CInt(IsPackingZone).ToString + "," + Comments + ")"
            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            myConnection.Close()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Targets the single zone identified by CompanyId and ZoneId. True is returned even when no
    ''' row matched, because the affected-row count from ExecuteNonQuery is ignored.
    ''' </summary>
    Public Function UpdateStorageZone(ByVal CompanyId As Integer, ByVal ZoneId As Integer, ByVal Name As String, ByVal Capacity As Single, ByVal IsPackingZone As Boolean, ByVal Comments As String) As Boolean
        Dim myConnection As New SqlConnection(MyBase.ConnectionString)
        Dim myCommand As New SqlCommand
        Dim Sql As String
        FormatToSQL(Name)
        FormatToSQL(Comments)

        Try
            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.Text

            Sql = "UPDATE tblStorageZones SET "
            Sql += " Name = " + Name
            Sql += ", Capacity = " + Capacity.ToString
            ' Uses the same -1/0 encoding as InsertStorageZone, so values written by either method
            ' compare alike.
            Sql += ", IsPackingZone = " + CInt(IsPackingZone).ToString
            Sql += ", Comments = " + Comments
            Sql += " WHERE CompanyId = " + CompanyId.ToString
            Sql += " AND ZoneId = " + ZoneId.ToString

            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            myConnection.Close()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the zone row. True means the statement ran, not that a row existed.
    ''' </summary>
    Public Function DeleteStorageZone(ByVal CompanyId As Integer, ByVal ZoneId As Integer) As Boolean
        Dim myConnection As New SqlConnection(MyBase.ConnectionString)
        Dim myCommand As New SqlCommand
        Dim Sql As String

        Try
            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.Text

            Sql = "DELETE FROM tblStorageZones WHERE CompanyId = " + CompanyId.ToString
            Sql += " AND ZoneId = " + ZoneId.ToString

            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            myConnection.Close()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Calls the DeleteStorageZoneAndAreas stored procedure with the company and zone as
    ''' parameters. Like the text-based deletes, any error becomes False.
    ''' </summary>
    Public Function DeleteStorageZoneAndAreas(ByVal CompanyId As Integer, ByVal ZoneId As Integer) As Boolean
        Dim myConnection As New SqlConnection(MyBase.ConnectionString)
        Dim myCommand As New SqlCommand

        Try
            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.StoredProcedure

            myCommand.Parameters.Add(New SqlParameter("@CompanyId", CompanyId))
            myCommand.Parameters.Add(New SqlParameter("@ZoneId", ZoneId))
            myCommand.CommandText = "DeleteStorageZoneAndAreas"

            myCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            myConnection.Close()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Unlike the Boolean methods above, this one lets connection and procedure errors propagate to
    ''' the caller. The Using blocks dispose the command and connection on both paths.
    ''' </summary>
    Public Sub RegisterShippedDateOnOrderChanges(ByVal orderId As Integer, ByVal shippedDate As Date, ByVal changedBy As String)
        Using myConnection As New SqlConnection(MyBase.ConnectionString)
            Using myCommand = New SqlCommand("[dbo].[RegisterShippedDateOnOrderChanges]", myConnection)

                myCommand.CommandType = CommandType.StoredProcedure
                myCommand.Parameters.AddWithValue("@OrderId", orderId)
                myCommand.Parameters.AddWithValue("@ShippedDate", shippedDate)
                myCommand.Parameters.AddWithValue("@ChangedBy", changedBy)
                myCommand.Connection.Open()
                myCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region "Bill of Lading"

    ''' <summary>
    ''' Follows each box from tblFinalProductInventory to its work order and then to its order line.
    ''' A box must have a work order linked to an order line of the requested order to appear.
    ''' Status is matched against ZoneId, so only boxes currently in that zone are returned.
    ''' </summary>
    Public Function GetBoxesStored(ByVal OrderId As Integer, ByVal ZoneId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim Sql As String = ""

        Sql = "SELECT tblFinalProductInventory.BoxId, tblFinalProductInventory.CompanyId, tblFinalProductInventory.WorkOrderId,"
        Sql += " tblWorkOrders.Employee, tblWorkOrders.DateAssigned, tblOrderLines.OrderId, tblOrderLines.Name, tblOrderLines.BoxCode,"
        Sql += " tblOrderLines.Pack, tblFinalProductInventory.Status, tblOrderLines.Slot"
        Sql += " FROM tblFinalProductInventory INNER JOIN"
        Sql += " tblWorkOrders ON tblFinalProductInventory.WorkOrderId = tblWorkOrders.WorkOrderId INNER JOIN"
        Sql += " tblOrderLines ON tblWorkOrders.LineId = tblOrderLines.LineId"
        Sql += " WHERE tblOrderLines.OrderId = " + OrderId.ToString()
        Sql += " AND tblFinalProductInventory.Status = " + ZoneId.ToString()
        Sql += " ORDER BY " + ToOrderBy(SortBy, SortMode)
        Return Me.GetDataTable(Sql)
    End Function

    Public Function PWOGetBoxesStored(ByVal OrderId As Integer, ByVal ZoneId As Integer, ByVal CustomerId As Integer, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal LineId As Integer = -1) As DataTable
        Dim dt As DataTable
        Dim sb As New StringBuilder

        ' Looks up the customer's AllowPrintBatchShippingLabel flag for the order first, because
        ' it decides whether unpalletised boxes are filtered out below.
        sb.AppendLine("SELECT ISNULL(AllowPrintBatchShippingLabel, 0) FROM tblCustomers INNER JOIN tblOrders ON tblOrders.CustomerId = tblCustomers.CustomerId")
        sb.AppendLine(String.Format("WHERE OrderId = {0}", OrderId))

        Dim AllowPrintPalletShippingLabel As Boolean
        Dim obj As Object = GetScalar(sb.ToString)
        ' A DBNull or Nothing result leaves the flag False. Otherwise the scalar's string form is
        ' parsed, so a bit column read as True gives "True" and then True.
        AllowPrintPalletShippingLabel = Not (obj Is DBNull.Value Or IsNothing(obj)) AndAlso Boolean.Parse(CStr(obj))
        sb.Clear()

        sb.AppendLine("SELECT tblFinalProductInventory.BoxId, tblFinalProductInventory.CompanyId, tblFinalProductInventory.WorkOrderId,")
        sb.AppendLine("ISNULL(tblProductionWorkOrders.Employee, tblProductionWorkOrders.ProductionGroup) AS Employee, tblProductionWorkOrders.DateAssigned,")
        sb.AppendLine("tblOrderLines.OrderId, tblOrderLines.Name, tblOrderLines.BoxCode, tblOrderLines.Pack, tblFinalProductInventory.Status, tblOrderLines.Slot,")
        sb.AppendLine("tblFinalProductInventory.PalletId")
        ' Nested join: the production work order, its lines and the inventory are joined first,
        ' then attached to tblOrderLines by LineId. Boxes with no production work order line are
        ' therefore dropped by this query.
        sb.AppendLine("FROM tblOrderLines INNER JOIN tblProductionWorkOrders INNER JOIN")
        sb.AppendLine("tblProductionWorkOrderLines ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId INNER JOIN")
        sb.AppendLine("tblFinalProductInventory ON tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventory.WorkOrderId ON")
        sb.AppendLine("tblOrderLines.LineId = tblFinalProductInventory.LineId")
        ' With the default LineId of -1 the filter is the whole order; any other LineId filters on
        ' that line alone, and OrderId is then not used.
        sb.AppendLine(String.Format("{0}", IIf(LineId = -1, String.Format("WHERE tblOrderLines.OrderId = {0}", OrderId), String.Format("WHERE tblOrderLines.LineId = {0}", LineId))))
        sb.AppendLine(String.Format("AND tblFinalProductInventory.Status = {0}", ZoneId))
        If CustomerId <> -1 Then sb.AppendLine(String.Format("AND tblFinalProductInventory.CustomerID = {0}", CustomerId))
        ' When the customer allows batch shipping labels, only boxes already assigned to a pallet
        ' are returned.
        If AllowPrintPalletShippingLabel Then sb.AppendLine("AND tblFinalProductInventory.PalletId IS NOT NULL")
        sb.AppendLine(String.Format("ORDER BY {0}", ToOrderBy(SortBy, SortMode)))

        dt = GetDataTable(sb.ToString)

        sb.Clear()
        ' Runs the fallback query only when the first query returned no rows at all. For example,
        ' if two of an order's three boxes have production work order lines, the first query
        ' returns those two and the third box is not looked up.
        If dt.Rows.Count = 0 Then
            sb.AppendLine("SELECT tblFinalProductInventory.BoxId, tblFinalProductInventory.CompanyId, tblFinalProductInventory.WorkOrderId,")
            ' Employee and DateAssigned are filled with placeholders so the fallback returns the
            ' same columns as the production query, and callers can bind either result the same
            ' way.
            sb.AppendLine("'' AS Employee, NULL AS DateAssigned,")
            sb.AppendLine("tblOrderLines.OrderId, tblOrderLines.Name, tblOrderLines.BoxCode, tblOrderLines.Pack, tblFinalProductInventory.Status, tblOrderLines.Slot,")
            sb.AppendLine("tblFinalProductInventory.PalletId")
            sb.AppendLine("FROM tblOrderLines INNER JOIN  tblFinalProductInventory ON tblFinalProductInventory.LineId = tblOrderLines.LineId")
            sb.AppendLine(String.Format("{0}", IIf(LineId = -1, String.Format("WHERE tblOrderLines.OrderId = {0}", OrderId), String.Format("WHERE tblOrderLines.LineId = {0}", LineId))))
            sb.AppendLine(String.Format("AND tblFinalProductInventory.Status = {0}", ZoneId))
            If CustomerId <> -1 Then sb.AppendLine(String.Format("AND tblFinalProductInventory.CustomerID = {0}", CustomerId))
            If AllowPrintPalletShippingLabel Then sb.AppendLine("AND tblFinalProductInventory.PalletId IS NOT NULL")
            sb.AppendLine(String.Format("ORDER BY {0}", ToOrderBy(SortBy, SortMode)))
            dt = GetDataTable(sb.ToString)
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Links boxes to the line through tblProductionWorkOrderLines.OrderLineId rather than the
    ''' inventory's LineId. It applies no Status, customer or pallet filter, so boxes in every zone
    ''' are returned, and there is no PalletId column.
    ''' </summary>
    Public Function PWOGetBoxesStoredByLineId(ByVal LineId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim Sql As String = ""

        Sql = "SELECT tblFinalProductInventory.BoxId, tblFinalProductInventory.CompanyId, tblFinalProductInventory.WorkOrderId, "
        Sql += " ISNULL(tblProductionWorkOrders.Employee, tblProductionWorkOrders.ProductionGroup) AS Employee, tblProductionWorkOrders.DateAssigned, "
        Sql += " tblOrderLines.OrderId, tblOrderLines.Name, tblOrderLines.BoxCode, tblOrderLines.Pack, tblFinalProductInventory.Status, tblOrderLines.Slot"
        Sql += " FROM tblOrderLines INNER JOIN tblProductionWorkOrders INNER JOIN "
        Sql += " tblProductionWorkOrderLines ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId INNER JOIN"
        Sql += " tblFinalProductInventory ON tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventory.WorkOrderId ON "
        Sql += " tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId"
        Sql += " WHERE tblOrderLines.LineId = " + LineId.ToString()
        Sql += " ORDER BY " + ToOrderBy(SortBy, SortMode)
        Return Me.GetDataTable(Sql)
    End Function

    Public Function PWOGetBoxesStoredByStoreOrderId(ByVal StoreOrderId As Integer, ByVal CustomerId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sb As New StringBuilder

        ' TOP 1 makes the join return a single flag value even when several store-order rows
        ' match.
        sb.AppendLine("SELECT TOP 1 ISNULL(AllowPrintBatchShippingLabel, 0) FROM tblCustomers")
        sb.AppendLine("INNER JOIN qryStoreOrders ON tblCustomers.CustomerId = qryStoreOrders.CustomerId")
        sb.AppendLine(String.Format("WHERE StoreOrderId = {0}", StoreOrderId))
        Dim AllowPrintPalletShippingLabel As Object = Boolean.Parse(CStr(GetScalar(sb.ToString)))

        sb.Clear()
        sb.AppendLine("SELECT qryStoreOrders.StoreOrderId, tblFinalProductInventory.BoxId,tblFinalProductInventory.CustomerID, tblFinalProductInventory.CompanyId,")
        sb.AppendLine("tblOrderLines.OrderId, tblOrderLines.Name, tblOrderLines.BoxCode, tblOrderLines.Pack, tblFinalProductInventory.Status, tblOrderLines.Slot,")
        sb.AppendLine("tblFinalProductInventory.WorkOrderId, tblFinalProductInventory.DateAssigned,")
        sb.AppendLine("tblFinalProductInventory.PalletId")
        sb.AppendLine("FROM qryStoreOrders INNER JOIN tblOrderLines INNER JOIN tblFinalProductInventory")
        sb.AppendLine("ON tblOrderLines.LineId = tblFinalProductInventory.LineId ON qryStoreOrders.OrderId = tblOrderLines.OrderId")
        sb.AppendLine(String.Format("WHERE StoreOrderId = {0}", StoreOrderId))
        ' Excludes boxes whose Status is negative, and keeps every non-negative status, unlike
        ' PWOGetBoxesStored, which matches one zone.
        sb.AppendLine("AND Status >= 0")
        If CustomerId <> -1 Then sb.AppendLine(String.Format("AND tblFinalProductInventory.CustomerId = {0}", CustomerId))
        ' The flag was stored as Object, so CBool converts it back before deciding on the pallet
        ' filter.
        If CBool(AllowPrintPalletShippingLabel) Then sb.AppendLine("AND tblFinalProductInventory.PalletId IS NOT NULL")
        sb.AppendLine(String.Format("ORDER BY {0}", ToOrderBy(SortBy, SortMode)))

        Return GetDataTable(sb.ToString)
    End Function

    ''' <summary>
    ''' Writes the manually entered bill-of-lading fields on the order. An empty Comments value
    ''' becomes NULL through FormatToSQL.
    ''' </summary>
    Public Function UpdateBillOfLading(ByVal OrderId As Integer, ByVal PalletsShipped As Integer, ByVal PalletExchange As Boolean, ByVal Comments As String) As Boolean
        Dim myConnection As New SqlConnection(MyBase.ConnectionString)
        Dim myCommand As New SqlCommand
        Dim Sql As String
        FormatToSQL(Comments)

        Try
            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.Text

            Sql = "UPDATE tblOrders SET"
            Sql += " PalletsShipped = " + PalletsShipped.ToString()
            Sql += ", ShippingComments = " + Comments
            ' PalletExchange is written explicitly as 1 or 0 here, not through CInt, which would
            ' give -1.
            If PalletExchange Then
                Sql += ", PalletExchange = 1"
            Else
                Sql += ", PalletExchange = 0"
            End If
            Sql += " WHERE OrderId = " + OrderId.ToString()

            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Return False
        Finally
            myConnection.Close()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The connection is opened outside the Try, so a connection failure throws to the caller. A
    ''' failing query returns 0 instead.
    ''' </summary>
    Public Function GetBoxesTotalVolume(ByVal OrderId As Integer) As Double
        Dim myConnection As New SqlConnection(MyBase.ConnectionString)
        Dim myCommand As New SqlCommand
        Dim Sql As String

        myCommand.Connection = myConnection
        myCommand.Connection.Open()
        ' Each line contributes its box count times one box's length × width × height, divided by
        ' 1728. For example, 10 boxes of 12×12×12 give 10 × 1728 / 1728 = 10. ISNULL returns 0
        ' when the order has no matching lines.
        Sql = "SELECT ISNULL(SUM(tblOrderLines.Boxes * (tblBoxes.Length * tblBoxes.Width * tblBoxes.Height)/1728),0) AS Volume"
        Sql += " FROM tblOrderLines INNER JOIN"
        Sql += " tblBoxes ON tblOrderLines.BoxCode = tblBoxes.BoxCode"
        Sql += " WHERE tblOrderLines.OrderId = " + OrderId.ToString
        myCommand.CommandText = Sql

        Try
            Return CDbl(myCommand.ExecuteScalar())
        Catch ex As Exception
            Return 0
        Finally
            myConnection.Close()
            myConnection.Dispose()
            myCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fills in a bill of lading automatically. It computes the order's box volume and the cubic
    ''' rate for the order's customer and carrier pair, then writes the freight to the order and to
    ''' each line. It logs the acceptance, and all of this runs inside one transaction.
    ''' </summary>
    Public Function AutoBillOfLading(ByVal OrderId As Integer, ByVal AcceptedBy As String) As Boolean
        Dim myConnection As New SqlConnection(MyBase.ConnectionString)
        Dim myCommand As New SqlCommand
        Dim myTransation As SqlTransaction = Nothing
        Dim Sql As String
        Dim BoxesVolume As Double
        Dim Freight As Double
        ' The timestamp is formatted with invariant culture and seconds fixed at 00, so every
        ' entry is logged to the minute in the same format on every server locale.
        Dim LogDate As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)

        Try
            myConnection.Open()
            myTransation = myConnection.BeginTransaction()

            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.Text
            myCommand.Transaction = myTransation

            Sql = "SELECT ISNULL(SUM(tblOrderLines.Boxes * (tblBoxes.Length * tblBoxes.Width * tblBoxes.Height)/1728),0) AS BoxesVolume"
            Sql += " FROM tblOrderLines INNER JOIN"
            Sql += " tblBoxes ON tblOrderLines.BoxCode = tblBoxes.BoxCode"
            Sql += " WHERE tblOrderLines.OrderId = " + OrderId.ToString()
            myCommand.CommandText = Sql
            ' A failing volume query is treated as zero volume instead of aborting the whole bill
            ' of lading.
            Try
                BoxesVolume = CDbl(myCommand.ExecuteScalar)
            Catch ex As Exception
                BoxesVolume = 0
            End Try

            ' Takes the rate from the carrier row that matches both the order's customer and its
            ' carrier. If no row exists, ExecuteScalar returns Nothing and CDbl turns that into 0.
            Sql = "SELECT ISNULL(CubicRate, 0) AS Freight FROM tblCustomersAndCarriers"
            Sql += " WHERE CustomerId = (SELECT CustomerId FROM tblOrders WHERE OrderId = " + OrderId.ToString() + ")"
            Sql += " AND CarrierId = (SELECT CarrierId FROM tblOrders WHERE OrderId = " + OrderId.ToString() + ")"
            myCommand.CommandText = Sql
            Try
                Freight = CDbl(myCommand.ExecuteScalar)
            Catch ex As Exception
                Freight = 0
            End Try

            ' BillOfLading is incremented rather than set, so each run raises the counter by one.
            ' PalletsShipped and PalletExchange are reset to 0.
            Sql = "UPDATE tblOrders SET BillOfLading = BillOfLading + 1"
            Sql += ", PalletsShipped = 0"
            Sql += ", ShippingComments = 'Bill Of Lading Auto-Generated'"
            ' Order freight is rate × volume. For example, a rate of 2.5 and a volume of 10 give
            ' 25. Invariant culture keeps the decimal point as "." for SQL.
            Sql += ", Freight = " + (Freight * BoxesVolume).ToString(System.Globalization.CultureInfo.InvariantCulture)
            Sql += ", PalletExchange = 0"
            Sql += " WHERE OrderId = " + OrderId.ToString()

            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()

            ' Line freight uses one box's dimensions from qryShippingOrderLines times the rate,
            ' with no box-count factor. For example, a 24×12×12 box gives 3456 / 1728 = 2, times
            ' 2.5, for 5.
            Sql = "UPDATE tblOrderLines SET Freight = "
            Sql += "(SELECT BoxLength * BoxWidth * BoxHeight / 1728 FROM qryShippingOrderLines"
            Sql += " WHERE qryShippingOrderLines.LineId = tblOrderLines.LineId) * " + Freight.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Sql += " WHERE OrderId = " + OrderId.ToString()

            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()

            ' ADD CHANGE
            Sql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
            Sql += "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
            Sql += OrderId.ToString() + ","
            Sql += "@AcceptedBy,"
            Sql += "'Bill of Lading',"
            Sql += "'N/A',"
            Sql += "'Accepted',"
            Sql += "'N/A',"
            Sql += "'" + LogDate + "'"
            Sql += ")"
            ' Writes the change-log row in the same transaction. The acceptor's name is sent as
            ' the @AcceptedBy parameter, while the other values are fixed literals.
            myCommand.CommandText = Sql
            ' The parameter is added only after the earlier statements have run, so it is attached
            ' only to this insert.
            myCommand.Parameters.AddWithValue("@AcceptedBy", AcceptedBy)
            myCommand.ExecuteNonQuery()

            ' Only now do the order update, the line updates and the log row become visible
            ' together. Any earlier failure skips this line.
            myTransation.Commit()

            Return True
        Catch ex As Exception
            ' The rollback is guarded because the failure may occur before BeginTransaction has
            ' returned a transaction.
            If myTransation IsNot Nothing Then myTransation.Rollback()
            Return False
        Finally
            myConnection.Close()
            If myTransation IsNot Nothing Then myTransation.Dispose()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

#End Region

End Class
