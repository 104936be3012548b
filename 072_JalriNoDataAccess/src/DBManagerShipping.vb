' Reads and writes shipping pick orders on SQL Server and turns reader rows into thin pick-order,
' pick-order-line and box objects. Each loader reads the reader's current row, and the loaders for
' orders and lines also call other data managers to fetch related carrier, customer and product
' objects. The public methods each open their own connection from the inherited ConnString and
' close and dispose it in a Finally block. Pick-order totals come from summing picked-box rows, so
' an order's Boxes and FullBoxes reflect what has been picked. Saving an order inserts or updates
' one row inside a transaction.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Enums

Partial Public Class DBManagerShipping
    Inherits DBManagerCommon

#Region "Dll imports"
    ''' <summary>
    ''' Windows print spooler entry points from winspool.drv. OpenPrinter and StartDocPrinter are
    ''' bound to their ANSI variants through Alias, and WritePrinter passes its buffer as a String
    ''' with an explicit byte count.
    ''' </summary>
    Private Declare Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As Int32) As Int32
    Private Declare Function StartDocPrinter Lib "winspool.drv" Alias "StartDocPrinterA" (ByVal hPrinter As IntPtr, ByVal Level As Int32, ByRef pDocInfo As DOC_INFO_1) As Int32
    Private Declare Function StartPagePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Int32
    Private Declare Function WritePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr, ByVal pBuf As String, ByVal cdBuf As Int32, ByRef pcWritten As Int32) As Int32
    Private Declare Function EndDocPrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Int32
    Private Declare Function EndPagePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Int32
    Private Declare Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Int32
#End Region

    ''' <summary>
    ''' The connection string is handed to DBManagerCommon, and the methods here read it back as
    ''' ConnString for their own connections and for the helper managers they create.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

#Region "Private methods"
    ''' <summary>
    ''' Builds a pick order from the reader's current row, so the caller must already have called
    ''' Read. The row must carry the aggregated Boxes and FullBoxes columns produced by the
    ''' pick-order queries below. A new DBManagerCarriers is created on each call, and it does one
    ''' carrier-group lookup for each row loaded.
    ''' </summary>
    Private Function LoadThinShippingPickOrder(ByVal DataReader As IDataReader) As ThinShippingPickOrder
        Dim c As New ThinShippingPickOrder

        Dim DBManCarriers As New DBManagerCarriers(ConnString)

        c.Id = CType(DataReader.Item("ShippingPickOrderId"), Integer)
        c.CreationDate = CType(DataReader.Item("DateCreated"), Date)
        c.CreatedBy = CType(Cast(DataReader.Item("CreatedBy"), TypeCode.String, False), String)
        c.Name = CType(DataReader.Item("Name"), String)
        c.PickingDate = CType(DataReader.Item("PickingDate"), Date)
        c.ShippingDate = CType(DataReader.Item("ShippingDate"), Date)
        c.DeliveryDate = CType(DataReader.Item("DeliveryDate"), Date)
        ' The column is read as a Double and CInt rounds it to the nearest whole number, with
        ' halves going to the even neighbour: 2.5 becomes 2 and 3.5 becomes 4.
        c.FullBoxesPerPickingOrder = CInt(CType(DataReader.Item("FullBoxesPerPickingOrder"), Double))
        c.CarrierGroup = DBManCarriers.GetThinCarrierGroup(CType(DataReader.Item("CarrierGroupId"), Integer))
        ' A NULL Comments column leaves the property at whatever value a new ThinShippingPickOrder
        ' gives it.
        If (DataReader.Item("Comments") Is DBNull.Value) = False Then c.Comments = CType(DataReader.Item("Comments"), String)
        ' Boxes and FullBoxes are sums over picked-box rows. ISNULL in the queries turns an order
        ' with no picked boxes into 0 rather than DBNull, which these casts could not convert.
        c.Boxes = CType(DataReader.Item("Boxes"), Integer)
        c.FullBoxes = CType(DataReader.Item("FullBoxes"), Double)
        c.Release = CType(DataReader.Item("Release"), Boolean)
        ' NULL is checked explicitly because a DBNull value cannot be cast to the enum type.
        If DataReader.Item("CarrierGroupingProductMode") Is DBNull.Value Then
            c.CarrierGroupingProductMode = Nothing
        Else
            c.CarrierGroupingProductMode = CType(DataReader.Item("CarrierGroupingProductMode"), ShippingProductGroupingMode)
        End If

        Return c
    End Function

    ''' <summary>
    ''' Maps one pick-order line row into a ThinShippingPickOrderLine. Three helper managers are
    ''' created on each call, and the product, store and carrier are each fetched with a separate
    ''' lookup by id, so loading n lines makes 3n extra lookups.
    ''' </summary>
    Private Function LoadThinShippingPickOrderLine(ByVal DataReader As IDataReader) As ThinShippingPickOrderLine
        Dim l As New ThinShippingPickOrderLine

        Dim DBManCustomers As New DBManagerCustomers(ConnString)
        Dim DBManProducts As New DBManagerProducts(ConnString)
        Dim DBManCarriers As New DBManagerCarriers(ConnString)

        l.Id = CType(DataReader.Item("ShippingPickOrderLineId"), Integer)
        l.ShippingPickOrderId = CType(DataReader.Item("ShippingPickOrderId"), Integer)
        l.OrderId = CType(DataReader.Item("OrderId"), Integer)
        l.OrderLineId = CType(DataReader.Item("OrderLineId"), Integer)
        l.ProductVendorCode = CType(DataReader.Item("ProductVendorCode"), String)
        l.Product = DBManProducts.GetThinProduct(CType(DataReader.Item("RecipeId"), Integer))
        l.ProductName = CType(DataReader.Item("ProductName"), String)
        ' The value first goes through a String conversion and is then parsed by CInt. Any column
        ' type whose text is a number will load, but text that is not numeric throws.
        l.Boxes = CInt(CType(DataReader.Item("Boxes"), String))
        l.FullBoxes = CType(DataReader.Item("FullBoxes"), Double)
        l.Store = DBManCustomers.GetThinCustomer(CType(DataReader.Item("CustomerId"), Integer))
        l.Carrier = DBManCarriers.GetThinCarrier(CType(DataReader.Item("CarrierId"), Integer))
        l.Slot = CType(DataReader.Item("Slot"), Integer)
        l.BoxCode = CType(DataReader.Item("BoxCode"), String)
        l.Pack = CType(DataReader.Item("Pack"), Integer)

        Return l
    End Function

    ''' <summary>
    ''' Maps an AWB box row. All AWB and sequence fields are read as strings, so every one of those
    ''' columns must be non-NULL.
    ''' </summary>
    Private Function LoadThinCSFIBox(ByVal DataReader As IDataReader) As ThinCSFIBox
        Dim c As New ThinCSFIBox


        c.AWB = CType(DataReader.Item("AWB"), String)
        c.AWBYear = CType(DataReader.Item("AWBYear"), String)
        c.AWBMonth = CType(DataReader.Item("AWBMonth"), String)
        c.AWBDay = CType(DataReader.Item("AWBDay"), String)
        c.StartSequence = CType(DataReader.Item("StartSequence"), String)
        c.EndSequence = CType(DataReader.Item("EndSequence"), String)
        c.CharSequence = CType(DataReader.Item("CharSequence"), String)
        c.PieceId = CType(DataReader.Item("PieceId"), String)
        ' A NULL ship date becomes the base class's date null value instead of DBNull. Callers
        ' test for "not shipped" by comparing against DBManagerCommon.GetDateNullValue.
        If (DataReader.Item("DateShipped") Is DBNull.Value) = False Then
            c.DateShipped = CType(DataReader.Item("DateShipped"), Date)
        Else
            c.DateShipped = DBManagerCommon.GetDateNullValue
        End If
        ' A missing picked-box link becomes DBManagerCommon.GetIntegerNullValue, so a box not yet
        ' tied to a pick line still loads.
        If (DataReader.Item("ShippingPickOrderLineBoxesPickedId") Is DBNull.Value) = False Then
            c.ShippingPickOrderLineBoxesPickedId = CType(DataReader.Item("ShippingPickOrderLineBoxesPickedId"), Integer)
        Else
            c.ShippingPickOrderLineBoxesPickedId = DBManagerCommon.GetIntegerNullValue
        End If

        Return c
    End Function

    ''' <summary>
    ''' Accepts only word characters, dots, square brackets, commas and spaces, so a value like
    ''' "dbo.tblShippingPickOrders.PickingDate" or "DESC" passes and one containing a semicolon or a
    ''' quote does not. Nothing is treated as an empty string, and an empty string matches the
    ''' pattern.
    ''' </summary>
    Private Shared Function IsValidSortExpression(ByVal Expression As String) As Boolean
        Return Regex.IsMatch(If(Expression, ""), "^[\w\.\[\], ]*$")
    End Function
#End Region

#Region "Shipping Pick Orders"
    ''' <summary>
    ''' Counts the inventory rows for one line and customer that have a non-NULL BoxId. COUNT
    ''' returns 0 when nothing matches, so the result is 0 rather than Nothing. Any database error
    ''' is rethrown to the caller after the connection is closed.
    ''' </summary>
    Public Function GetTotalBoxesAssigned(ByVal LineId As Integer, ByVal StoreId As Integer) As Integer
        Dim Conn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim Total As Integer = 0
        Dim Query As String = ""

        Query = " SELECT COUNT(BoxId) FROM tblFinalProductInventory WHERE "
        Query &= " LineId = " & LineId.ToString & " AND "
        Query &= " CustomerId = " & StoreId.ToString

        Conn.Open()
        Cmd.CommandText = Query
        Cmd.Connection = Conn

        Try
            Total = CType(Cmd.ExecuteScalar(), Integer)
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Cmd.Dispose()
        End Try
        Return Total
    End Function

    ''' <summary>
    ''' Returns the pick orders whose picking date falls within the range, with picked-box totals,
    ''' sorted by the caller's column and direction. Invalid sort text returns Nothing before any
    ''' connection is opened, and a failure while reading also returns Nothing instead of a partial
    ''' list. A caller can therefore tell an error (Nothing) from no matches (an empty list).
    ''' </summary>
    Public Function GetThinShippingPickOrders(ByVal PickingDateFrom As String, ByVal PickingDateTo As String, ByVal SortBy As String, ByVal SortMode As String) As List(Of ThinShippingPickOrder)
        If Not IsValidSortExpression(SortBy) OrElse Not IsValidSortExpression(SortMode) Then Return Nothing

        Dim Conn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim L As New List(Of ThinShippingPickOrder)

        Dim Query As String = "SELECT dbo.tblShippingPickOrders.ShippingPickOrderId, dbo.tblShippingPickOrders.Name, dbo.tblShippingPickOrders.PickingDate, "
        Query &= "dbo.tblShippingPickOrders.ShippingDate, tblShippingPickOrders.CarrierGroupingProductMode, "
        Query &= "dbo.tblShippingPickOrders.DeliveryDate, dbo.tblShippingPickOrders.DateCreated, dbo.tblShippingPickOrders.CreatedBy, dbo.tblShippingPickOrders.Comments, "
        Query &= "dbo.tblShippingPickOrders.FullBoxesPerPickingOrder, dbo.tblShippingPickOrders.CarrierGroupId, dbo.tblShippingPickOrders.Status, dbo.tblShippingPickOrders.Release, "
        ' The RIGHT OUTER JOIN to tblShippingPickOrders keeps orders that have no lines or no
        ' picked boxes. Their SUMs are NULL and ISNULL turns them into 0.
        Query &= "ISNULL(SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes), 0) AS Boxes, ISNULL(SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes), 0) AS FullBoxes "
        Query &= "FROM dbo.tblShippingPickOrderLinesBoxesPicked INNER JOIN "
        Query &= "dbo.tblShippingPickOrderLines ON "
        Query &= "dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId = dbo.tblShippingPickOrderLines.ShippingPickOrderLineId RIGHT OUTER JOIN "
        Query &= "dbo.tblShippingPickOrders ON dbo.tblShippingPickOrderLines.ShippingPickOrderId = dbo.tblShippingPickOrders.ShippingPickOrderId "
        Query &= "WHERE dbo.tblShippingPickOrders.PickingDate >= @PickingDateFrom "
        If PickingDateTo <> "" Then Query &= " AND dbo.tblShippingPickOrders.PickingDate <= @PickingDateTo "
        ' The GROUP BY must list every non-aggregated column in the SELECT, so a column added
        ' above has to be added here too.
        Query &= "GROUP BY dbo.tblShippingPickOrders.ShippingPickOrderId, dbo.tblShippingPickOrders.Name, dbo.tblShippingPickOrders.PickingDate, "
        Query &= "dbo.tblShippingPickOrders.ShippingDate, dbo.tblShippingPickOrders.DeliveryDate, dbo.tblShippingPickOrders.DateCreated, "
        Query &= "dbo.tblShippingPickOrders.CreatedBy, dbo.tblShippingPickOrders.Comments,tblShippingPickOrders.CarrierGroupingProductMode, "
        Query &= "dbo.tblShippingPickOrders.FullBoxesPerPickingOrder, dbo.tblShippingPickOrders.CarrierGroupId, dbo.tblShippingPickOrders.Status, dbo.tblShippingPickOrders.Release "
        ' SortBy and SortMode are concatenated into the text as given, so they are limited to the
        ' pattern checked on entry. SortBy must name a column in the select list or its alias, or
        ' the query fails and the method returns Nothing.
        Query &= " ORDER BY " & SortBy & " " & SortMode

        Conn.Open()
        Cmd.Connection = Conn
        Cmd.CommandText = Query
        ' The lower bound is always applied. A Nothing value is sent as an empty string.
        Cmd.Parameters.AddWithValue("@PickingDateFrom", If(PickingDateFrom, ""))
        If PickingDateTo <> "" Then Cmd.Parameters.AddWithValue("@PickingDateTo", PickingDateTo)

        Try
            DataReader = Cmd.ExecuteReader()
            While DataReader.Read()
                L.Add(LoadThinShippingPickOrder(DataReader))
            End While
        Catch ex As Exception
            L = Nothing
        Finally
            ' The reader is closed only if ExecuteReader succeeded and it is still open, and the
            ' connection is closed in every case.
            If DataReader Is Nothing = False Then
                If DataReader.IsClosed = False Then
                    DataReader.Close()
                    DataReader.Dispose()
                End If
            End If
            Conn.Close()
            Conn.Dispose()
            Cmd.Dispose()
        End Try
        Return L
    End Function

    ''' <summary>
    ''' Loads a single pick order by id with the same totals as the list query. It returns Nothing
    ''' when no row matches or when the query fails. Only the first row is read, and grouping by the
    ''' order's columns yields at most one row per id.
    ''' </summary>
    Public Function GetThinShippingPickOrder(ByVal Id As Integer) As ThinShippingPickOrder
        Dim Conn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim C As ThinShippingPickOrder = Nothing

        Dim Query As String = "SELECT dbo.tblShippingPickOrders.ShippingPickOrderId, dbo.tblShippingPickOrders.Name, dbo.tblShippingPickOrders.PickingDate, "
        Query &= "dbo.tblShippingPickOrders.ShippingDate, tblShippingPickOrders.CarrierGroupingProductMode, "
        Query &= "dbo.tblShippingPickOrders.DeliveryDate, dbo.tblShippingPickOrders.DateCreated, dbo.tblShippingPickOrders.CreatedBy, dbo.tblShippingPickOrders.Comments, "
        Query &= "dbo.tblShippingPickOrders.FullBoxesPerPickingOrder, dbo.tblShippingPickOrders.CarrierGroupId, dbo.tblShippingPickOrders.Status, "
        Query &= "ISNULL(SUM(dbo.tblShippingPickOrderLinesBoxesPicked.Boxes), 0) AS Boxes, ISNULL(SUM(dbo.tblShippingPickOrderLinesBoxesPicked.FullBoxes), 0) AS FullBoxes, dbo.tblShippingPickOrders.Release "
        Query &= "FROM dbo.tblShippingPickOrderLinesBoxesPicked INNER JOIN "
        Query &= "dbo.tblShippingPickOrderLines ON "
        Query &= "dbo.tblShippingPickOrderLinesBoxesPicked.ShippingPickOrderLineId = dbo.tblShippingPickOrderLines.ShippingPickOrderLineId RIGHT OUTER JOIN "
        Query &= "dbo.tblShippingPickOrders ON dbo.tblShippingPickOrderLines.ShippingPickOrderId = dbo.tblShippingPickOrders.ShippingPickOrderId "
        Query &= "WHERE dbo.tblShippingPickOrders.ShippingPickOrderId = " & Id.ToString
        Query &= "GROUP BY dbo.tblShippingPickOrders.ShippingPickOrderId, dbo.tblShippingPickOrders.Name, dbo.tblShippingPickOrders.PickingDate, "
        Query &= "dbo.tblShippingPickOrders.ShippingDate, dbo.tblShippingPickOrders.DeliveryDate, dbo.tblShippingPickOrders.DateCreated, "
        Query &= "dbo.tblShippingPickOrders.CreatedBy, dbo.tblShippingPickOrders.Comments, tblShippingPickOrders.CarrierGroupingProductMode,"
        Query &= "dbo.tblShippingPickOrders.FullBoxesPerPickingOrder, dbo.tblShippingPickOrders.CarrierGroupId, dbo.tblShippingPickOrders.Status, dbo.tblShippingPickOrders.Release "

        Conn.Open()
        Cmd.Connection = Conn
        Cmd.CommandText = Query

        Try
            DataReader = Cmd.ExecuteReader()
            If DataReader.Read Then
                C = LoadThinShippingPickOrder(DataReader)
            End If
        Catch ex As Exception
            C = Nothing
        Finally
            If DataReader Is Nothing = False Then
                If DataReader.IsClosed = False Then
                    DataReader.Close()
                    DataReader.Dispose()
                End If
            End If
            Conn.Close()
            Conn.Dispose()
            Cmd.Dispose()
        End Try
        Return C
    End Function

    ''' <summary>
    ''' Inserts the order when its Id is -1 and otherwise updates the existing row, in one
    ''' transaction. On any error the transaction is rolled back and the exception is rethrown.
    ''' CarrierGroup must be set, since its Id is read in both branches. The same object is
    ''' returned, with its Id filled in after an insert.
    ''' </summary>
    Public Function SaveShippingPickOrder(ByVal ShippingPickOrder As ThinShippingPickOrder) As ThinShippingPickOrder
        Dim Conn As New SqlConnection(ConnString)
        Dim Trans As SqlTransaction
        Dim Cmd As New SqlCommand
        Dim Query As String = ""
        Dim NewcId As Integer = -1

        Conn.Open()
        Cmd.Connection = Conn
        Trans = Conn.BeginTransaction
        Cmd.CommandType = CommandType.Text
        Cmd.Transaction = Trans

        Try
            'Creating the new shipping pick order
            If ShippingPickOrder.Id = -1 Then
                ' The new key comes from the base class's GetNextID for this table and key column
                ' rather than from the database on insert. It is written explicitly in the INSERT
                ' and copied back into the object only after ExecuteNonQuery succeeds.
                NewcId = MyBase.GetNextID("tblShippingPickOrders", "ShippingPickOrderId")
                Query = "INSERT INTO tblShippingPickOrders (ShippingPickOrderId, Name, PickingDate, ShippingDate, DeliveryDate, Comments, CreatedBy, "
                Query &= "FullBoxesPerPickingOrder, CarrierGroupId, Release) VALUES ("
                Query &= NewcId.ToString & ","
                Query += FormatSQLString(ShippingPickOrder.Name) + ","
                ' Dates are written as two-digit month, two-digit day and four-digit year using
                ' the invariant culture, so the text does not depend on the current thread's
                ' culture.
                Query += FormatSQLString(ShippingPickOrder.PickingDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)) + ","
                Query += FormatSQLString(ShippingPickOrder.ShippingDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)) + ","
                Query += FormatSQLString(ShippingPickOrder.DeliveryDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)) + ","
                Query += FormatSQLString(ShippingPickOrder.Comments) + ","
                Query += FormatSQLString(ShippingPickOrder.CreatedBy) + ","
                Query &= ShippingPickOrder.FullBoxesPerPickingOrder.ToString & ","
                ' A new order always starts with Release set to 0. CarrierGroupingProductMode and
                ' Status are not written here.
                Query &= ShippingPickOrder.CarrierGroup.Id.ToString & ", 0)"
                Cmd.CommandText = Query
                Cmd.ExecuteNonQuery()
                ShippingPickOrder.Id = NewcId
                'updates an existing shipping pick order
            Else
                ' An update rewrites name, dates, comments, box target and carrier group only.
                ' CreatedBy, DateCreated and Release keep their stored values.
                Query = "UPDATE tblShippingPickOrders SET "
                Query += "Name = " + FormatSQLString(ShippingPickOrder.Name) + ","
                Query += "PickingDate = " + FormatSQLString(ShippingPickOrder.PickingDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)) + ","
                Query += "ShippingDate = " + FormatSQLString(ShippingPickOrder.ShippingDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)) + ","
                Query += "DeliveryDate = " + FormatSQLString(ShippingPickOrder.DeliveryDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)) + ","
                Query += "Comments = " + FormatSQLString(ShippingPickOrder.Comments) + ","
                Query += "FullBoxesPerPickingOrder = " + ShippingPickOrder.FullBoxesPerPickingOrder.ToString & ","
                Query += "CarrierGroupId = " + ShippingPickOrder.CarrierGroup.Id.ToString & " "
                Query += "WHERE ShippingPickOrderId = " + ShippingPickOrder.Id.ToString
                Cmd.CommandText = Query
                Cmd.ExecuteNonQuery()
            End If
            ' Commit happens only after the single INSERT or UPDATE succeeds.
            Trans.Commit()
        Catch ex As Exception
            Trans.Rollback()
            Throw ex
        Finally
            ' Cleanup runs after a commit or a rollback. The transaction is disposed after the
            ' connection has been closed.
            Conn.Close()
            Cmd.Dispose()
            Trans.Dispose()
            Conn.Dispose()
        End Try
        Return ShippingPickOrder
    End Function

#End Region

End Class
