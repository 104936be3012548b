' Reads, deletes and reports on the boxes of sale order lines and the hardgoods packed in them,
' and also serves admin-tool line updates and LZString-compressed JSON entry points for whole sale
' orders. Loading a box row runs a separate query for its hardgoods, and each hardgood row then
' asks a DBManagerHardgoods for its hardgood, so one box read opens nested connections. Methods
' that take a caller's SqlCommand run on that command's connection and any transaction set on it,
' while the others open, close and dispose their own connection. The line-level deletes remove
' hardgood rows before box rows because the hardgood delete finds its rows through those same box
' rows. The compressed methods expect and return JSON compressed with LZString's UTF-16 form, so
' callers must use the same encoding on both sides.
Imports System.Data.SqlClient
Imports System.Text
Imports GalviNor.Core
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Tools
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Integration.Core
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports Newtonsoft.Json
Imports LZStringCSharp

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "Load objects"

    ''' <summary>
    ''' Maps the reader's current row (OrderLineBoxId, LineId, BoxCode, BoxSizeCode, DateCreated,
    ''' DateModified) to a box and then fills its hardgood list. The reader must already be
    ''' positioned on a row.
    ''' </summary>
    Protected Function LoadSaleOrderLineBox(ByVal DataReader As IDataReader) As SaleOrderLineBox
        Dim SaleOrderLineBox As New SaleOrderLineBox

        SaleOrderLineBox.Id = Cast(DataReader("OrderLineBoxId"), TypeCode.Int32, False)
        SaleOrderLineBox.LineId = Cast(DataReader("LineId"), TypeCode.Int32, False)
        SaleOrderLineBox.BoxCode = Cast(DataReader("BoxCode"), TypeCode.String, False)
        SaleOrderLineBox.BoxSizeCode = Cast(DataReader("BoxSizeCode"), TypeCode.String, False)
        SaleOrderLineBox.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)
        SaleOrderLineBox.DateModified = Cast(DataReader("DateModified"), TypeCode.DateTime, False)

        ' Runs a second query on a new connection while the caller's reader is still open on this
        ' row, so each box loaded costs one more round trip.
        SaleOrderLineBox.SaleOrderLineBoxHardgoods = GetSaleOrderLinesBoxHardgoods(Cast(DataReader("OrderLineBoxId"), TypeCode.Int32, False))

        Return SaleOrderLineBox
    End Function

    ''' <summary>
    ''' Returns every hardgood row stored for the given box, each fully built by
    ''' LoadSaleOrderLineBoxHardgood. The result is a new list on every call, and it is empty when
    ''' the box has none.
    ''' </summary>
    Public Function GetSaleOrderLinesBoxHardgoods(ByVal OrderLineBoxId As Integer) As List(Of SaleOrderLineBoxHardgood)

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SaleOrderLineBoxHardgoods As New List(Of SaleOrderLineBoxHardgood)
        Dim SaleOrderLineBoxHardgood As SaleOrderLineBoxHardgood
        Dim SQL As String = "SELECT * FROM tblOrderLinesBoxHardgoods "
        SQL &= " WHERE OrderLineBoxId = '" & OrderLineBoxId.ToString & "'"
        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SQL

        Try
            DataReader = Command.ExecuteReader
            Do While DataReader.Read
                SaleOrderLineBoxHardgood = New SaleOrderLineBoxHardgood
                SaleOrderLineBoxHardgood = LoadSaleOrderLineBoxHardgood(DataReader)
                SaleOrderLineBoxHardgoods.Add(SaleOrderLineBoxHardgood)
            Loop
        Catch ex As Exception
            ' Any failure is passed to the caller. An empty list means the box has no
            ' hardgoods.
            Throw
        Finally
            ' The reader is closed only if the loop left it open. The connection and command are
            ' then released in every case, including after an exception.
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then
                    DataReader.Close()
                    DataReader.Dispose()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return SaleOrderLineBoxHardgoods

    End Function

    ''' <summary>
    ''' Each call creates its own DBManagerHardgoods on the same connection string and looks up the
    ''' hardgood by the row's HardgoodId and HardgoodType, so every row costs one further lookup
    ''' through that manager.
    ''' </summary>
    Protected Function LoadSaleOrderLineBoxHardgood(ByVal DataReader As IDataReader) As SaleOrderLineBoxHardgood
        Dim SaleOrderLineBoxHardgood As New SaleOrderLineBoxHardgood
        Dim HardgoodsDBManager As New DBManagerHardgoods(ConnString)

        SaleOrderLineBoxHardgood.Id = Cast(DataReader("OrderLineBoxHardgoodId"), TypeCode.Int32, False)
        SaleOrderLineBoxHardgood.SaleOrderLineBoxId = Cast(DataReader("OrderLineBoxId"), TypeCode.Int32, False)
        SaleOrderLineBoxHardgood.Hardgood = HardgoodsDBManager.GetThinHardgoodFromIdAndType(Cast(DataReader("HardgoodId"), TypeCode.Int32, False), Cast(DataReader("HardgoodType"), TypeCode.String, False))
        SaleOrderLineBoxHardgood.Quantity = Cast(DataReader("Quantity"), TypeCode.Decimal, False)
        SaleOrderLineBoxHardgood.AdditionalText = Cast(DataReader("AdditionalText"), TypeCode.String, False)
        SaleOrderLineBoxHardgood.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)
        SaleOrderLineBoxHardgood.DateModified = Cast(DataReader("DateModified"), TypeCode.DateTime, False)

        Return SaleOrderLineBoxHardgood
    End Function

    ''' <summary>
    ''' Removes the stored hardgood rows of a box whose ids are no longer in the box's in-memory
    ''' list, keeping the rest. It uses the caller's open command, so it runs inside whatever
    ''' transaction the caller has set. For example, a list holding ids 4 and 7 builds "4,7," and
    ''' then "4,7", giving DELETE ... WHERE OrderLineBoxId = &lt;box id&gt; AND
    ''' OrderLineBoxHardgoodId NOT IN(4,7).
    ''' </summary>
    Private Sub DeleteOrderLineBoxHardgoods(ByVal SaleOrderLineBox As SaleOrderLineBox, ByVal Command As SqlCommand)
        Dim SQL As String
        Dim HardgoodIds As String = ""

        For Each SaleOrderLineBoxHardgood As SaleOrderLineBoxHardgood In SaleOrderLineBox.SaleOrderLineBoxHardgoods
            HardgoodIds &= SaleOrderLineBoxHardgood.Id.ToString & ","
        Next

        ' An empty hardgood list deletes every stored hardgood row of that box.
        If HardgoodIds <> "" Then
            ' Drops the trailing comma so the id list is valid inside NOT IN(...).
            HardgoodIds = HardgoodIds.TrimEnd(CChar(","))
        End If

        Try
            SQL = " DELETE FROM tblOrderLinesBoxHardgoods WHERE OrderLineBoxId = " + FormatSQLString(SaleOrderLineBox.Id)
            ' The NOT IN clause is added only when the list held at least one id.
            If HardgoodIds <> "" Then
                SQL += " AND OrderLineBoxHardgoodId NOT IN(" & HardgoodIds.ToString & ")"
            End If

            Command.CommandText = SQL
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Deletes a single hardgood row by its own id on a fresh connection, outside any caller
    ''' transaction.
    ''' </summary>
    Public Sub DeleteOrderLineBoxHardgood(ByVal OrderLineBoxHardgoodId As Integer)
        Dim SQL As String
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Connection.Open()
        Command.Connection = Connection

        Try
            SQL = "DELETE FROM tblOrderLinesBoxHardgoods WHERE OrderLineBoxHardgoodId = " & OrderLineBoxHardgoodId.ToString
            Command.CommandText = SQL
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes all boxes of an order line and their hardgoods through the caller's command, so both
    ''' statements join the caller's transaction. The command's CommandText is left holding the
    ''' second DELETE when this returns.
    ''' </summary>
    Public Sub DeleteSaleOrderLineBox(OrderLineId As Integer, ByRef Command As SqlCommand)
        Dim SQL As String
        Try
            SQL = " DELETE FROM tblorderlinesBoxHardgoods "
            ' Hardgoods go first: the subquery finds them through tblorderlinesBoxes, so if the
            ' boxes were deleted first it would match nothing and the hardgood rows would remain.
            SQL &= " WHERE OrderLineBoxId IN (SELECT OrderlineBoxId FROM tblorderlinesBoxes WHERE LineId = " & OrderLineId.ToString() & ") "

            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            SQL = ""
            SQL = " DELETE FROM tblorderlinesBoxes "
            SQL &= " WHERE LineId = " & OrderLineId.ToString

            Command.CommandText = SQL
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub DeleteSaleOrderLineBox(OrderLineId As Integer)
        Dim SQL As New StringBuilder()

        Using Connection As New SqlConnection(ConnString)
            Using Command As New SqlCommand()
                Command.Connection = Connection

                Connection.Open()

                Try
                    SQL.Append("DELETE FROM tblorderlinesBoxHardgoods ")
                    SQL.Append("WHERE OrderLineBoxId IN (SELECT OrderlineBoxId FROM tblorderlinesBoxes WHERE LineId = @OrderLineId)")

                    Command.CommandText = SQL.ToString()
                    Command.Parameters.AddWithValue("@OrderLineId", OrderLineId)
                    Command.ExecuteNonQuery()

                    SQL.Clear()
                    SQL.Append("DELETE FROM tblorderlinesBoxes ")
                    SQL.Append("WHERE LineId = @OrderLineId")

                    ' The @OrderLineId parameter added for the first statement is still in
                    ' Command.Parameters, so the second statement reuses it without adding it
                    ' again.
                    Command.CommandText = SQL.ToString()
                    Command.ExecuteNonQuery()
                Catch ex As Exception
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lists each vendor's boxes for the lines of one order, and only for orders with SalesProgram
    ''' = 1. It returns Nothing instead of throwing when the query fails, so callers must check for
    ''' Nothing.
    ''' </summary>
    Public Function GetGrowersByOrder(ByVal OrderId As Integer) As DataTable
        Dim SQL As String
        Dim DT As DataTable

        Try
            ' Item pads ExternalSequenceNumber to three digits: 7 gives '0007' and RIGHT 3 gives
            ' '007', while 1234 gives '0001234' and then '234'. Rows are sorted by this text.
            SQL = "SELECT RIGHT('000' + CAST(tblOrderLines.ExternalSequenceNumber AS VARCHAR), 3) AS Item, tblVendors.Name AS VendorCode, "
            ' A vendor row without its own Boxes value falls back to the line's Boxes. The WHERE
            ' clause applies the same fallback and keeps only rows where the result is at least 1.
            SQL &= "tblOrderLineVendors.VendorCode AS Grower, ISNULL(tblOrderLineVendors.Boxes, tblOrderLines.Boxes) AS Boxes, tblOrderLines.VendorCode AS Code "
            SQL &= "FROM tblOrderLineVendors "
            SQL &= "INNER JOIN tblOrderLines ON tblOrderLineVendors.OrderLineId = tblOrderLines.LineId "
            SQL &= "INNER JOIN tblVendors ON tblVendors.VendorId = tblOrderLineVendors.VendorId "
            SQL &= "INNER JOIN tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId "
            SQL &= "WHERE tblOrders.SalesProgram = 1 "
            SQL &= "AND ISNULL(tblOrderLineVendors.Boxes, tblOrderLines.Boxes) >= 1 "
            SQL &= String.Format("AND tblOrderLines.OrderId = {0} ", OrderId.ToString)
            SQL &= "ORDER BY Item"

            DT = GetDataTable(SQL)
        Catch ex As Exception
            Dim y As String = ex.Message
            DT = Nothing
        End Try

        Return DT
    End Function

    ''' <summary>
    ''' Recomputes the line's box UPC label and writes its number, pull date and retail price into
    ''' the matching tblOrderLines row. It works on a deep clone, so the caller's object is not
    ''' changed, and it returns that clone.
    ''' </summary>
    Public Function UpdateSaleOrderLineForAdminTool(ByVal SaleOrderId As Integer, ByVal SaleOrderLine As SaleOrderLine) As SaleOrderLine
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim SQL As String
        Dim UPCLabelBox As UPCLabel
        Dim UPCLabelBunch As UPCLabel
        Command.Connection = Connection

        SaleOrderLine = DirectCast(SaleOrderLine.DeepClone(), SaleOrderLine)
        Dim _ProductName As String = SaleOrderLine.ProductName.Trim()

        Try
            Connection.Open()
            If SaleOrderLine.Product IsNot Nothing Then
                ' A line without a Product gets a label whose fields are all Nothing, and those
                ' Nothing values are what the UPDATE then writes.
                UPCLabelBox = GetSaleOrderLineUPCBox(SaleOrderLine)
            Else
                UPCLabelBox = New UPCLabel() With {.Name = Nothing, .Number = Nothing, .PullDate = Nothing, .RetailPrice = Nothing}
            End If

            If SaleOrderLine.ProductName.Length > 50 Then
                _ProductName = SaleOrderLine.ProductName.ToUpper().Substring(0, 50)
            Else
                _ProductName = SaleOrderLine.ProductName.ToUpper()
            End If


            SQL = "UPDATE tblOrderLines SET "
            ' Each value goes through GetLenghtCorrectedField with the table and column name and
            ' the command, which is used only after Connection.Open above.
            SQL += "UPCBox = " + FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "UPCBox", UPCLabelBox.Number)) + ","
            SQL += "PullDateBox = " + FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "PullDateBox", UPCLabelBox.PullDate)) + ","
            SQL += "RetailPriceBox = " + FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "RetailPriceBox", UPCLabelBox.RetailPrice))
            ' The WHERE clause matches both the order id and the line id, so a line id that
            ' belongs to another order updates no row.
            SQL += " WHERE OrderId = " + FormatSQLString(SaleOrderId)
            SQL += " AND LineId = " + FormatSQLString(SaleOrderLine.Id)
            Command.CommandText = SQL
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return SaleOrderLine
    End Function



    ''' <summary>
    ''' Follows the same steps as UpdateSaleOrderLineForAdminTool, but the SET list holds only
    ''' UPCBox and RetailPriceBox. PullDateBox therefore keeps its stored value.
    ''' </summary>
    Public Function UpdateSaleOrderLinePullDateForAdminTool(ByVal SaleOrderId As Integer, ByVal SaleOrderLine As SaleOrderLine) As SaleOrderLine
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim SQL As String
        Dim UPCLabelBox As UPCLabel
        Dim UPCLabelBunch As UPCLabel
        Command.Connection = Connection

        SaleOrderLine = DirectCast(SaleOrderLine.DeepClone(), SaleOrderLine)
        Dim _ProductName As String = SaleOrderLine.ProductName.Trim()

        Try
            Connection.Open()
            If SaleOrderLine.Product IsNot Nothing Then
                UPCLabelBox = GetSaleOrderLineUPCBox(SaleOrderLine)
            Else
                UPCLabelBox = New UPCLabel() With {.Name = Nothing, .Number = Nothing, .PullDate = Nothing, .RetailPrice = Nothing}
            End If

            If SaleOrderLine.ProductName.Length > 50 Then
                _ProductName = SaleOrderLine.ProductName.ToUpper().Substring(0, 50)
            Else
                _ProductName = SaleOrderLine.ProductName.ToUpper()
            End If


            SQL = "UPDATE tblOrderLines SET "
            SQL += "UPCBox = " + FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "UPCBox", UPCLabelBox.Number)) + ","
            SQL += "RetailPriceBox = " + FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "RetailPriceBox", UPCLabelBox.RetailPrice))
            SQL += " WHERE OrderId = " + FormatSQLString(SaleOrderId)
            SQL += " AND LineId = " + FormatSQLString(SaleOrderLine.Id)
            Command.CommandText = SQL
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return SaleOrderLine
    End Function

    ''' <summary>
    ''' Reads the shipment lines of one order line from qrySalesLinesShipmentLines. Null
    ''' CustomerSubGroup, UPCLabelType, UPCBox and UPCName values come back as '-', and the * that
    ''' follows returns those columns a second time, unchanged.
    ''' </summary>
    Public Function GetqrySalesLinesShipmentLines(ByVal OrderLineId As Integer) As DataTable
        Dim SQL As String
        SQL = "  SELECT ISNULL(CustomerSubGroup,'-') AS CustomerSubGroup ,FinalCustomer,PONumber,ISNULL(UPCLabelType,'-') AS UPCLabelType, ISNULL(UPCBox,'-') AS UPCBox,ISNULL(UPCName,'-') AS UPCName,* FROM qrySalesLinesShipmentLines WHERE OrderLineId = " & OrderLineId.ToString
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns every row and column of tblBoxes, with no filter.
    ''' </summary>
    Public Function GetBoxesFull() As DataTable
        Dim SQL As String
        SQL = "  select * from tblBoxes "
        Return GetDataTable(SQL)
    End Function
    ''' <summary>
    ''' Returns every row of TblFlowerStemsStandTypes, with no filter.
    ''' </summary>
    Public Function GetConvertBulk() As DataTable
        Dim SQL As String

        SQL = "  select * from TblFlowerStemsStandTypes "

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns the production planning rows of one order line that either belong to a batch or have
    ''' Origin 'BOM'. The IN list holds only the one id.
    ''' </summary>
    Public Function GetSaleOrderLineBOM(ByVal OrderLineId As Integer) As DataTable
        Dim SQL As String
        SQL = " SELECT * FROM TblproductionPlanningOrderLines where  OrderLineId IN(" & OrderLineId.ToString & ") AND (ProductionPlanningOrderBatchId IS NOT NULL OR Origin='BOM') "

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Sets isLegalizedOrder and bulkFlowerConsecutive on this instance and then runs the normal
    ''' compressed save. Nothing here resets them, so later saves on the same instance still see
    ''' these values.
    ''' </summary>
    Public Function SaveSaleOrderFixedCompressedBulkFlower(ByVal SaleOrder As String, ByVal bulkFlowerConsecutive As Integer) As String
        isLegalizedOrder = True
        Me.bulkFlowerConsecutive = bulkFlowerConsecutive
        Return SaveSaleOrderFixedCompressed(SaleOrder)
    End Function


    ''' <summary>
    ''' Decompresses the UTF-16 LZString payload, deserializes it as a SaleOrder, saves it through
    ''' SaveSaleOrderFixed, and returns the response serialized and compressed the same way.
    ''' Decompression, deserialization or save errors reach the caller before the Try is entered.
    ''' </summary>
    Public Function SaveSaleOrderFixedCompressed(ByVal SaleOrder As String) As String
        Dim SaleOrderDecompress = LZStringCSharp.LZString.DecompressFromUTF16(SaleOrder)
        Dim _SaleOrder = JsonConvert.DeserializeObject(Of SaleOrder)(SaleOrderDecompress)
        Dim SaleOrderResponse = SaveSaleOrderFixed(_SaleOrder)
        Dim SaleOrderCompress As String
        Try
            Dim json = JsonConvert.SerializeObject(SaleOrderResponse)
            SaleOrderCompress = LZStringCSharp.LZString.CompressToUTF16(json)
        Catch ex As Exception
            Throw ex
        End Try

        Return SaleOrderCompress
    End Function

    ''' <summary>
    ''' Loads an order by id and, for GroupId 2, requires the order's customer to be among the
    ''' user's customers, throwing otherwise. Other groups pass without this check. An order that is
    ''' not found is serialized as the JSON text null and still compressed.
    ''' </summary>
    Public Function GetSaleOrderWithUserValidationCompressed(OrderId As Integer, CompanyId As Integer, UserId As Integer, GroupId As Integer) As String
        Dim _SaleOrder As SaleOrder
        Dim _SaleOrderJson As String
        Dim _SaleOrderCompress As String
        Try
            _SaleOrder = GetSaleOrder(OrderId, "")
            If Not _SaleOrder Is Nothing Then
                If GroupId = 2 Then 'SalesAgent
                    Dim customers As DataTable = GetSalePersonCustomersBasicInfo(CompanyId, UserId)
                    ' DataTable.Select filters the user's customer rows by the order's customer
                    ' id. No match means the user may not see this order, and the exception names
                    ' the customer's account number.
                    Dim filteredCustomers() As System.Data.DataRow = customers.Select("CustomerId = " & _SaleOrder.Customer.Id.ToString())
                    If filteredCustomers.Length = 0 Then
                        Throw New Exception("You don't have access to Customer " & _SaleOrder.Customer.AccountNumber.ToString())
                    End If
                End If
            End If
            _SaleOrderJson = JsonConvert.SerializeObject(_SaleOrder)
            _SaleOrderCompress = LZStringCSharp.LZString.CompressToUTF16(_SaleOrderJson)
        Catch ex As Exception
            Throw ex
        End Try
        Return _SaleOrderCompress
    End Function

    ''' <summary>
    ''' Does the same as the id overload, but looks the order up by OrderReference. A missing order
    ''' likewise returns the compressed JSON null.
    ''' </summary>
    Public Function GetSaleOrderWithUserValidationCompressed(OrderReference As String, CompanyId As Integer, UserId As Integer, GroupId As Integer) As String
        Dim _SaleOrder As SaleOrder
        Dim _SaleOrderJson As String
        Dim _SaleOrderCompress As String = Nothing
        Try
            _SaleOrder = GetSaleOrder(OrderReference)
            If Not _SaleOrder Is Nothing Then
                If GroupId = 2 Then 'SalesAgent
                    Dim customers As DataTable = GetSalePersonCustomersBasicInfo(CompanyId, UserId)
                    Dim filteredCustomers() As System.Data.DataRow = customers.Select("CustomerId = " & _SaleOrder.Customer.Id.ToString())
                    If filteredCustomers.Length = 0 Then
                        Throw New Exception("You don't have access to Customer " & _SaleOrder.Customer.AccountNumber.ToString())
                    End If
                End If
            End If
            _SaleOrderJson = JsonConvert.SerializeObject(_SaleOrder)
            _SaleOrderCompress = LZStringCSharp.LZString.CompressToUTF16(_SaleOrderJson)
        Catch ex As Exception
            Throw ex
        End Try
        Return _SaleOrderCompress
    End Function
    Public Function GetStoresValidShippingDay(ByVal JsonDate As String, ByVal CurrentDate As Date) As DataTable
        Dim MyDataAdapter As New SqlDataAdapter
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DT As New DataTable

        Connection.Open()
        Command.Connection = Connection

        Try
            Command.CommandText = "GetStoresValidShippingDay"

            Command.CommandType = CommandType.StoredProcedure
            Command.Parameters.AddWithValue("@json", JsonDate)
            Command.Parameters.AddWithValue("@date", CurrentDate)


            MyDataAdapter.SelectCommand = Command
            MyDataAdapter.Fill(DT)

        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return DT
    End Function
    ''' <summary>
    ''' Returns the distinct orders due within the date range that have any line assigned to one of
    ''' the given customers, with each customer's store code from dbo.GetCustomerCode.
    ''' </summary>
    Public Function ValidateStoresInOrders(ByVal DueDateFrom As Date, ByVal DueDateTo As Date, ByVal StoreIds As List(Of Integer)) As DataTable
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim MyDataAdapter As New SqlDataAdapter
        Dim DT As New DataTable
        Dim myQuery As String

        Dim allstores As String = ""
        For Each store As Integer In StoreIds
            ' Joins the ids with commas and then drops the last one, so [12, 40] becomes "12,40"
            ' for the IN list below.
            allstores &= store.ToString() & ","
        Next
        If allstores.Length > 0 Then
            allstores = allstores.Substring(0, allstores.Length - 1)
        End If

        myQuery = " SELECT DISTINCT tblOrders.OrderId, tblOrderLinesAndCustomers.CustomerId, [dbo].[GetCustomerCode]('Store',tblOrderLinesAndCustomers.CustomerId) AS StoreNumber "
        myQuery &= " FROM tblOrders INNER JOIN tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId "
        myQuery &= " INNER JOIN tblOrderLinesAndCustomers ON tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId "
        ' Spans whole days, from 00:00 on DueDateFrom to the end of DueDateTo. Any time part of
        ' the two Date arguments is ignored.
        myQuery &= " WHERE (tblOrders.DueDate >= '" & DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "') AND (tblOrders.DueDate < '" & DueDateTo.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "') AND "

        myQuery &= " (tblOrderLinesAndCustomers.CustomerId IN (" & allstores & ")) "
        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandText = myQuery
            Command.CommandType = CommandType.Text
            MyDataAdapter.SelectCommand = Command
            MyDataAdapter.Fill(DT)
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return DT
    End Function

#End Region
End Class
