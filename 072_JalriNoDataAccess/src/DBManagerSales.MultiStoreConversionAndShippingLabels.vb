' Data-access routines for sale orders: UPC box labels, per-store box totals, customer transit
' times, conversion of a single-store order to a multi-store order, and customer shipping-label
' downloads with their status counters. Most methods open and dispose their own connection.
' GetCustomerTransitTime can instead run on a caller's command. GetEntityLocal and
' GetEntityExternal build their SQL through QuoteIdentifier and AddInListParameters.
' DownloadCustomerSpecialShippingLabels records each outcome through SetSubLineDownloadStatus,
' both on success and on failure.
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.BusinessEntities
Imports System.XML
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports GalviNor.Core

Partial Public Class DBManagerSales

    Inherits Common.DataAccess.DBManagerCommon

#Region "Methods"

    ''' <summary>
    ''' Reads one order line and maps it through LoadUPCBox; if no line matches, the caller gets a
    ''' fresh, empty UPCLabel rather than Nothing.
    ''' </summary>
    Public Function GetSaleOrderLineUPCBox(ByVal LineId As Int32) As UPCLabel

        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim rsData As SqlClient.SqlDataReader = Nothing
        Dim Label As New UPCLabel

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblOrderLines WHERE LineId = " + LineId.ToString()

        Try
            rsData = Command.ExecuteReader()
            If rsData.Read() Then Label = Me.LoadUPCBox(rsData)
        Catch ex As Exception
            Throw ex
        Finally
            If Not rsData Is Nothing AndAlso rsData.IsClosed = False Then
                rsData.Close()
                rsData.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Label

    End Function

    ''' <summary>
    ''' Sums the boxes allocated to one store on one order line.
    ''' </summary>
    Public Function GetStoreOrderLineTotalBoxes(ByVal StoreId As Integer, ByVal LineId As Integer) As Integer

        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Boxes As Object

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = " SELECT SUM(Boxes) FROM tblOrderLinesAndCustomers " & _
                              " WHERE LineId = " & LineId.ToString & " AND CustomerId = " & StoreId.ToString

        Try
            Boxes = Command.ExecuteScalar
            ' SUM over zero matching rows yields NULL, so a store with no allocation returns 0
            ' instead of failing in Integer.Parse.
            If Boxes Is Nothing OrElse Boxes Is DBNull.Value Then Boxes = 0
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Integer.Parse(CStr(Boxes))

    End Function

    ''' <summary>
    ''' Resolves the transit days for a customer on a weekday. A per-day row wins; otherwise the sum
    ''' of the customer's two transit fields is used; otherwise 0. For example, with no per-day row
    ''' and TransitTime1 = 2, TransitTime2 = NULL, the result is 2 + 0 = 2.
    ''' </summary>
    Public Function GetCustomerTransitTime(ByVal CustomerId As Int32, ByVal DayOfWeek As DayOfWeek, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As Int32

        Dim Connection As SqlClient.SqlConnection = Nothing
        Dim Command As SqlClient.SqlCommand
        Dim TransitTime As Object

        ' When a ContextCommand is passed, its connection and any transaction attached to it are
        ' reused. Its CommandText is overwritten, and the caller keeps ownership, so nothing is
        ' closed here.
        If ContextCommand Is Nothing Then
            Connection = New SqlClient.SqlConnection(Me.ConnString)
            Command = New SqlClient.SqlCommand
            Connection.Open()
            Command.Connection = Connection
        Else
            Command = ContextCommand
        End If

        Try
            Command.CommandText = " SELECT TransitTime FROM tblCustomersAndShippingDays " & _
                                  " WHERE CustomerId = " & CustomerId.ToString & " AND [Day] = " & CType(DayOfWeek, Integer).ToString
            TransitTime = Command.ExecuteScalar()

            If TransitTime Is Nothing OrElse TransitTime Is DBNull.Value Then
                Command.CommandText = " SELECT IsNull(TransitTime1, 0) + IsNull(TransitTime2, 0) FROM tblCustomers " & _
                                      " WHERE CustomerId = " & CustomerId.ToString
                TransitTime = Command.ExecuteScalar()
                If TransitTime Is Nothing OrElse TransitTime Is DBNull.Value Then TransitTime = 0
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If ContextCommand Is Nothing Then
                Connection.Close()
                Connection.Dispose()
                Command.Dispose()
            End If
        End Try

        Return Integer.Parse(CStr(TransitTime))

    End Function

    ''' <summary>
    ''' Turns an order whose lines have no store allocations into a multi-store order. One store
    ''' allocation carrying each line's full boxes is added per line, plus one store order, all for
    ''' DefaultStoreId or, when it is negative, the order's own customer. Returns True if the order
    ''' was already multi-store or the save succeeded, and False if the save returned Nothing.
    ''' </summary>
    Public Function ConvertSingleStoreOrderToMultiStoreOrder(ByVal SaleOrderId As Int32, ByVal DefaultStoreId As Int32, ByVal UserName As String) As Boolean

        Dim DbMCustomers As New DBManagerCustomers(Me.ConnString)
        Dim DbMSales As New DBManagerSales(Me.ConnString)
        Dim NewSaleOrder, SaleOrder As BusinessEntities.SaleOrder
        Dim NewSaleOrderLine As SaleOrderLine
        Dim NewSaleOrderLineStore As ThinSaleOrderLineStore
        Dim NewStoreOrder As New ThinStoreOrder
        Dim Success As Boolean = False
        Dim HasStoreAllocationEnabled As Boolean = False

        Dim IsAlreadyMultiStored As Object = False
        SaleOrder = DbMSales.GetSaleOrder(SaleOrderId, "")
        ' Only the first line is inspected, so the order must have at least one line; an order
        ' with an empty Lines collection throws here.
        If Not SaleOrder.Lines(0).SaleOrderLineStores Is Nothing AndAlso SaleOrder.Lines(0).SaleOrderLineStores.Count > 0 Then
            IsAlreadyMultiStored = True
        Else
            HasStoreAllocationEnabled = DbMCustomers.HasStoreAllocationEnabled(SaleOrder.Customer.Id)
            SaleOrder.Carrier.Id = -1
            SaleOrder.Released = True
            SaleOrder.Allocated = False
            SaleOrder.StoreAllocationEnabled = HasStoreAllocationEnabled
            For Each NewSaleOrderLine In SaleOrder.Lines
                NewSaleOrderLineStore = New ThinSaleOrderLineStore
                NewSaleOrderLineStore.LineId = -1
                NewSaleOrderLineStore.Boxes = NewSaleOrderLine.Boxes
                NewSaleOrderLineStore.Price = NewSaleOrderLine.Price
                ' With store allocation enabled, the boxes become projected and the allocation
                ' carries no price. The store order is also flagged temporary further down.
                If HasStoreAllocationEnabled Then
                    NewSaleOrderLine.BoxesProjected = NewSaleOrderLine.Boxes
                    NewSaleOrderLineStore.Price = 0
                End If
                NewSaleOrderLineStore.StoreId = IIf(DefaultStoreId >= 0, DefaultStoreId, SaleOrder.Customer.Id)
                NewSaleOrderLine.SaleOrderLineStores.Add(NewSaleOrderLineStore)
            Next
            NewStoreOrder.Id = -1
            NewStoreOrder.SaleOrderId = SaleOrder.Id
            NewStoreOrder.StoreId = IIf(DefaultStoreId >= 0, DefaultStoreId, SaleOrder.Customer.Id)
            If SaleOrder.StoreAllocationEnabled Then
                NewStoreOrder.IsTemporary = True
            End If
            NewStoreOrder.CreatedBy = SaleOrder.CreatedBy
            NewStoreOrder.DueDate = SaleOrder.DueDate
            NewStoreOrder.Carrier = New ThinCarrier
            SaleOrder.StoreOrders.Add(NewStoreOrder)
            ' Negative ids on the new allocation and store order mark them as new records for the
            ' save. The order-change log entry is written only when the save returns an order.
            NewSaleOrder = DbMSales.SaveSaleOrderFixed(SaleOrder)
            If Not NewSaleOrder Is Nothing Then
                IsAlreadyMultiStored = True
                Call DbMSales.InsertOrderChange(NewSaleOrder.Id, UserName, "Converted To Multi-Store Order", "", "", "N/A", -1, -1)
            Else
                IsAlreadyMultiStored = False
            End If
        End If
        Return IsAlreadyMultiStored

    End Function

    ''' <summary>
    ''' Returns the Field values of the chosen table, ordered by Field and concatenated with no
    ''' separator. For tblRecipes and tblCombos, each value is prefixed with GetProductCategoryCode
    ''' of its ProductId and a dash. An empty ObjectsIds selects every row.
    ''' </summary>
    Public Function GetEntityLocal(ByVal ObjectsIds As String, ByVal Table As String, ByVal Field As String) As String
        Dim Con As New SqlClient.SqlConnection(Me.ConnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim drData As SqlClient.SqlDataReader
        Dim Query As String = "SELECT * FROM " & QuoteIdentifier(Table) & ""
        Dim EntitiesIds As String = ""
        If ObjectsIds <> "" Then
            Query &= " WHERE " & QuoteIdentifier(Field) & " IN (" & AddInListParameters(Cmd, ObjectsIds) & ")"
        End If
        Query &= " Order By " & QuoteIdentifier(Field)
        Con.Open()
        Cmd.Connection = Con
        Cmd.CommandText = Query
        drData = Cmd.ExecuteReader
        While drData.Read
            If Table = "tblRecipes" OrElse Table = "tblCombos" Then
                EntitiesIds &= GetProductCategoryCode(CInt(drData("ProductId"))) & "-" & CStr(drData(Field))
            Else
                EntitiesIds &= CStr(drData(Field))
            End If
        End While
        drData.Close()
        Con.Close()
        Con.Dispose()
        Cmd.Dispose()
        Return EntitiesIds
    End Function

    ''' <summary>
    ''' Same concatenation as GetEntityLocal, but limited to one OwnerCompanyId and filtered and
    ''' ordered by ForeignId instead of Field. Field only chooses which column is returned.
    ''' </summary>
    Public Function GetEntityExternal(ByVal ObjectsIds As String, ByVal Table As String, ByVal Field As String, ByVal OwnerCompanyId As Integer) As String
        Dim Con As New SqlClient.SqlConnection(Me.ConnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim drData As SqlClient.SqlDataReader
        Dim Query As String = "SELECT * FROM " & QuoteIdentifier(Table) & ""
        Dim EntitiesIds As String
        Query &= " WHERE OwnerCompanyId = " & OwnerCompanyId.ToString
        If ObjectsIds <> "" Then
            Query &= " AND ForeignId IN (" & AddInListParameters(Cmd, ObjectsIds) & ")"
        End If
        Query &= " Order By ForeignId"
        Con.Open()
        Cmd.Connection = Con
        Cmd.CommandText = Query
        drData = Cmd.ExecuteReader
        While drData.Read
            If Table = "tblRecipes" OrElse Table = "tblCombos" Then
                EntitiesIds &= GetProductCategoryCode(CInt(drData("ProductId"))) & "-" & CStr(drData(Field))
            Else
                EntitiesIds &= CStr(drData(Field))
            End If
        End While
        drData.Close()
        Con.Close()
        Con.Dispose()
        Cmd.Dispose()
        Return EntitiesIds
    End Function

    ''' <summary>
    ''' Brackets every dot-separated part of a name. Existing brackets are stripped and their
    ''' doubled "]]" undone before re-escaping, so already-quoted names are not double-wrapped. For
    ''' example, "dbo.tblRecipes" becomes "[dbo].[tblRecipes]", and "[a]]b]" becomes "[a]]b]" again.
    ''' </summary>
    Private Shared Function QuoteIdentifier(ByVal Name As String) As String
        Dim Parts As String() = Name.Split("."c)
        For i As Integer = 0 To Parts.Length - 1
            Dim Part As String = Parts(i).Trim()
            If Part.Length >= 2 AndAlso Part.StartsWith("[") AndAlso Part.EndsWith("]") Then
                Part = Part.Substring(1, Part.Length - 2).Replace("]]", "]")
            End If
            Parts(i) = "[" & Part.Replace("]", "]]") & "]"
        Next
        Return String.Join(".", Parts)
    End Function

    Private Shared Function AddInListParameters(ByVal Cmd As SqlClient.SqlCommand, ByVal ObjectsIds As String) As String
        Dim Names As New System.Collections.Generic.List(Of String)
        For Each Item As String In ObjectsIds.Split(","c)
            Dim Value As String = Item.Trim()
            If Value.Length >= 2 AndAlso Value.StartsWith("'") AndAlso Value.EndsWith("'") Then
                Value = Value.Substring(1, Value.Length - 2).Replace("''", "'")
            End If
            Dim Name As String = "@Id" & Names.Count.ToString()
            Cmd.Parameters.AddWithValue(Name, Value)
            Names.Add(Name)
        Next
        Return String.Join(", ", Names.ToArray())
    End Function

    ''' <summary>
    ''' Downloads the label file from HttpServerAddress followed by the trimmed PO number into
    ''' FileDestinationDirectory. A SubLineId of -1 or lower skips all status recording.
    ''' </summary>
    Public Sub DownloadCustomerSpecialShippingLabels(ByVal SubLineId As Int32, ByVal SubLinePONumber As String, ByVal FileDestinationDirectory As String, ByVal HttpServerAddress As String)

        Dim DbMPrinting As New DBManagerPrinting(Me.ConnString)
        Dim Printer As BusinessEntities.Printer
        Dim FileName As String

        Try
            ' Any lookup failure or missing printer falls back to a printer named
            ' "ShippingLabelsStandardPrinter".
            Printer = DbMPrinting.GetPrinterByPrintingTaskAndZone("Customer Shipping Labels", -1)
            If Printer Is Nothing Then
                Printer = New BusinessEntities.Printer
                Printer.Name = "ShippingLabelsStandardPrinter"
            End If
        Catch ex As Exception
            Printer = New BusinessEntities.Printer
            Printer.Name = "ShippingLabelsStandardPrinter"
        End Try

        Try
            FileName = Tools.HTTP.HTTPManager.DownloadFile(HttpServerAddress & SubLinePONumber.Trim, FileDestinationDirectory)
        Catch ex As Exception
            ' A failed download is counted as a failed attempt before the exception is passed on
            ' to the caller.
            If (SubLineId > -1) Then Me.SetSubLineDownloadStatus(SubLineId, Nothing, False)
            Throw ex
        End Try

        If SubLineId > -1 Then
            If Not String.IsNullOrEmpty(FileName) Then
                ' The downloaded file name minus ".pdf" is stored as the tracking number, e.g.
                ' "ABC123.pdf" gives "ABC123". An empty file name is counted as a failure instead.
                Me.SetSubLineDownloadStatus(SubLineId, FileName.Replace(".pdf", ""), True)
            Else
                Me.SetSubLineDownloadStatus(SubLineId, Nothing, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates one sub-line's download counters and tracking number in a single UPDATE. Success
    ''' increments both LabelsPrinted and SuccededDownloadAttempts, while failure increments only
    ''' FailedDownloadAttempts. The tracking number is written in both cases.
    ''' </summary>
    Public Sub SetSubLineDownloadStatus(ByVal SubLineId As Int32, ByVal TrackingNumber As String, ByVal LabelsPrinted As Boolean)

        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand

        Connection.Open()
        Command.Connection = Connection

        Try
            Command.CommandText = "UPDATE tblOrderSubLines SET "
            If (LabelsPrinted = True) Then 'Se pudo imprimir correctamente Labels
                ' IsNull makes a NULL counter count as 0, so the first success sets it to 1.
                Command.CommandText &= "  LabelsPrinted = IsNull(LabelsPrinted,0) + 1, "
                Command.CommandText &= "  SuccededDownloadAttempts = IsNull(SuccededDownloadAttempts,0) + 1,  "
            Else
                Command.CommandText &= " FailedDownloadAttempts = IsNull(FailedDownloadAttempts,0) + 1,  "
            End If
            Command.CommandText += " TrackingNumber = " + Common.DataAccess.DBManagerCommon.FormatSQLString(TrackingNumber)
            Command.CommandText &= " WHERE OrderSubLineId = " & SubLineId.ToString
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

    End Sub

#End Region

End Class
