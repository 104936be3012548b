Imports System.Data
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "Standing Orders Update"

    ''' <summary>
    ''' Updates every editable column of one sale standing order line in a single UPDATE. When a
    ''' command is passed in, it runs on that command, so the caller's connection and any
    ''' transaction on it apply. Otherwise a new connection is opened for this call.
    ''' </summary>
    Private Sub UpDateSaleStandingOrderLine(ByVal SaleStandingOrderLine As SaleStandingOrderLine, Optional ByRef contextCommand As SqlClient.SqlCommand = Nothing)
        Dim SQL As String
        Dim Command As SqlClient.SqlCommand

        If Not contextCommand Is Nothing Then
            Command = contextCommand
        Else
            Command = New SqlClient.SqlCommand()
            Command.Connection = New SqlClient.SqlConnection(ConnString)
            Command.Connection.Open()
        End If
        SQL = "UPDATE tblSaleStandingOrderLines" &
              " SET "
        ' ProductId is filled from the product's type id and RecipeId from the product's own id,
        ' so the two columns come from different levels of the same product object.
        SQL += " ProductId = " + FormatSQLString(SaleStandingOrderLine.Product.ProductType.Id)
        SQL += ", RecipeId = " + FormatSQLString(SaleStandingOrderLine.Product.Id)
        SQL += ", IsCombo = " + FormatSQLString(SaleStandingOrderLine.Product.IsCombo)
        SQL += ", BoxCode = " + FormatSQLString(SaleStandingOrderLine.BoxCode)
        SQL += ", Pack = " + FormatSQLString(SaleStandingOrderLine.Pack)
        SQL += ", PackUnit = " + FormatSQLString(SaleStandingOrderLine.PackUnit)
        SQL += ", Price = " + FormatSQLString(SaleStandingOrderLine.Price)
        SQL += ", Stems = " + FormatSQLString(SaleStandingOrderLine.Stems)
        ' A CustomerId of -1 means no customer and is written as SQL NULL rather than as the
        ' number.
        If SaleStandingOrderLine.CustomerId <> -1 Then
            SQL += ", CustomerId = " + FormatSQLString(SaleStandingOrderLine.CustomerId)
        Else
            SQL += ", CustomerId = NULL"
        End If
        SQL += ", CostUnit = " + FormatSQLString(SaleStandingOrderLine.CostUnit)
        SQL += ", UPCNumber = " + FormatSQLString(SaleStandingOrderLine.UPC)
        SQL += ", SlotNumber = " + FormatSQLString(SaleStandingOrderLine.Slot)
        SQL += ", RetailPrice = " + FormatSQLString(SaleStandingOrderLine.RetailPrice)
        SQL += ", PullDate = " + FormatSQLString(SaleStandingOrderLine.PullDate)
        SQL += ", Reference = " + FormatSQLString(SaleStandingOrderLine.Reference)
        SQL += ", VendorId = " + FormatSQLString(SaleStandingOrderLine.VendorId)
        SQL += ", SequenceNumber = " + FormatSQLString(SaleStandingOrderLine.SequenceNumber)
        ' The row must match both the order id and the line id. A line whose SaleStandingOrderId
        ' is wrong updates nothing, and because the affected-row count from ExecuteNonQuery is
        ' ignored, that case raises no error.
        SQL += " WHERE SaleStandingOrderId = " & SaleStandingOrderLine.SaleStandingOrderId.ToString
        SQL += " AND SaleStandingOrderLineId = " & SaleStandingOrderLine.Id.ToString
        Command.CommandText = SQL
        Command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Changes only the Boxes count for one line on one weekday. If no row exists yet for that line
    ''' and day, nothing is inserted and the call still returns normally. The command is chosen the
    ''' same way as in UpDateSaleStandingOrderLine.
    ''' </summary>
    Private Sub UpDateSaleStandingOrderLineAndDay(ByVal StandingOrderLineDay As PurchaseStandingOrderLineDay, Optional ByRef contextCommand As SqlClient.SqlCommand = Nothing)
        Dim SQL As String
        Dim command As SqlClient.SqlCommand

        If Not contextCommand Is Nothing Then
            command = contextCommand
        Else
            command = New SqlClient.SqlCommand()
            command.Connection = New SqlClient.SqlConnection(ConnString)
            command.Connection.Open()
        End If
        SQL = "UPDATE tblSaleStandingOrderLinesAndDays" &
              " SET Boxes = " & StandingOrderLineDay.Boxes.ToString
        SQL += " WHERE SaleStandingOrderLineId = " & StandingOrderLineDay.StandingOrderLineId.ToString
        SQL += " AND [DayOfWeek] = " & StandingOrderLineDay.DayOfWeek.ToString

        command.CommandText = SQL
        command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Updates one line product, matched by its own id only. Each text field uses the same rule: an
    ''' empty value is stored as NULL, and any other value is wrapped in single quotes with each
    ''' embedded quote doubled. For example, O'Neil is written as 'O''Neil'. Quantity and
    ''' SequenceNumber are written as plain numbers.
    ''' </summary>
    Private Sub UpDateSaleStandingOrderLineProduct(ByVal SaleStandingOrderLineProduct As SaleStandingOrderLineProduct, Optional ByRef contextCommand As SqlClient.SqlCommand = Nothing)
        Dim SQL As String
        Dim command As SqlClient.SqlCommand

        If Not contextCommand Is Nothing Then
            command = contextCommand
        Else
            command = New SqlClient.SqlCommand()
            command.Connection = New SqlClient.SqlConnection(ConnString)
            command.Connection.Open()
        End If
        SQL = "UPDATE tblSaleStandingOrderLinesProducts"
        SQL += " SET [Quantity] = " & SaleStandingOrderLineProduct.Quantity.ToString
        ' In Visual Basic, Nothing compared with "" is equal. A Nothing field therefore takes the
        ' NULL branch, the same as an empty string.
        SQL += ", [UpcName] = " + IIf(SaleStandingOrderLineProduct.UpcName = "", "NULL", "'" &
                                      Replace(SaleStandingOrderLineProduct.UpcName, "'", "''") & "'")
        SQL += ", [UpcNumber] = " + IIf(SaleStandingOrderLineProduct.UpcNumber = "", "NULL", "'" &
                                        Replace(SaleStandingOrderLineProduct.UpcNumber, "'", "''") & "'")
        SQL += ", [PullDate] = " + IIf(SaleStandingOrderLineProduct.PullDate = "", "NULL", "'" &
                                       Replace(SaleStandingOrderLineProduct.PullDate, "'", "''") & "'")
        SQL += ", [RetailPrice] = " + IIf(SaleStandingOrderLineProduct.RetailPrice = "", "NULL", "'" &
                                          Replace(SaleStandingOrderLineProduct.RetailPrice, "'", "''") & "'")
        SQL += ", [SlotNumber] = " + IIf(SaleStandingOrderLineProduct.SlotNumber = "", "NULL", "'" &
                                         Replace(SaleStandingOrderLineProduct.SlotNumber, "'", "''") & "'")
        SQL += ", [Comments] = " + IIf(SaleStandingOrderLineProduct.Comments = "", "NULL", "'" &
                                         Replace(SaleStandingOrderLineProduct.Comments, "'", "''") & "'")
        SQL += ", [SequenceNumber] = " & SaleStandingOrderLineProduct.SequenceNumber.ToString
        SQL += ", [AlternativeUPCName] = " + IIf(SaleStandingOrderLineProduct.AlternativeUPCName = "", "NULL", "'" & Replace(SaleStandingOrderLineProduct.AlternativeUPCName, "'", "''") & "'")
        SQL += " WHERE SaleStandingOrderLineProductId = " & SaleStandingOrderLineProduct.Id.ToString
        command.CommandText = SQL
        command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Replaces the full set of weekdays for an order. All existing rows are deleted first, then
    ''' one row is inserted per entry in Days. An empty list therefore leaves the order with no
    ''' weekdays, and duplicate entries each get their own INSERT. The caller's command must already
    ''' have an open connection.
    ''' </summary>
    Private Sub SaveSaleStandingOrdersAndWeekDays(ByVal SaleStandingOrderId As Integer, ByVal Days As List(Of Integer),
        ByVal Command As SqlClient.SqlCommand)
        ' Each Integer in Days is converted to System.DayOfWeek as the loop assigns it to Day.
        Dim Day As System.DayOfWeek

        ' The delete has to run before the inserts. Otherwise the old weekdays would remain
        ' alongside the new ones.
        Command.CommandText = "DELETE FROM tblSaleStandingOrdersAndWeekDays" &
            " WHERE SaleStandingOrderId = " & SaleStandingOrderId.ToString
        Command.ExecuteNonQuery()

        For Each Day In Days
            Command.CommandText = "INSERT INTO tblSaleStandingOrdersAndWeekDays (SaleStandingOrderId, WeekDay) " +
                " VALUES (" + SaleStandingOrderId.ToString + "," + FormatSQLString(Day) + ")"
            Command.ExecuteNonQuery()
        Next

    End Sub

#End Region

#Region "Get StandingOrders"

    ''' <summary>
    ''' Returns the order with its lines and weekdays, or Nothing when no row matches. Any database
    ''' error is rethrown to the caller.
    ''' </summary>
    Public Function GetSaleStandingOrders(ByVal SaleStandingOrderId As Integer) As SaleStandingOrder
        Dim Connection As SqlClient.SqlConnection
        Dim Command As SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader = Nothing
        Dim SQL As String
        Dim SaleStandingOrder As SaleStandingOrder = Nothing

        Connection = New SqlClient.SqlConnection(ConnString)
        Command = New SqlClient.SqlCommand

        ' The ISNULL aliases come before *, so the result has two CarrierId and two
        ' FinalCustomerId columns. A lookup by name returns the first match, which means
        ' LoadSaleStandingOrder reads -1 instead of NULL for these two fields.
        SQL = "SELECT SaleStandingOrderId AS StandingOrderId, ISNULL(CarrierId,-1) AS CarrierId,ISNULL(FinalCustomerId,-1) AS FinalCustomerId, * FROM tblSaleStandingOrders WHERE SaleStandingOrderId = " & SaleStandingOrderId.ToString

        Connection.Open()
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.CommandText = SQL
        Try
            DataReader = Command.ExecuteReader()
            If DataReader.Read() Then
                ' LoadSaleStandingOrder runs two more queries. Each uses its own new connection,
                ' so they can run while this reader is still open.
                SaleStandingOrder = LoadSaleStandingOrder(DataReader)
            End If
        Catch ex As Exception
            SaleStandingOrder = Nothing
            Throw
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return SaleStandingOrder
    End Function

    ''' <summary>
    ''' Builds an order from the reader's current row without advancing the reader. CarrierId and
    ''' FinalCustomerId are -1 only when the query supplies the ISNULL aliases, as
    ''' GetSaleStandingOrders does. With another query, those columns arrive as stored. Lines and
    ''' weekdays are fetched afterwards, so each loaded order costs two extra queries.
    ''' </summary>
    Private Function LoadSaleStandingOrder(ByVal DataReader As IDataReader) As SaleStandingOrder
        Dim SaleStandingOrder As SaleStandingOrder
        SaleStandingOrder = New SaleStandingOrder
        SaleStandingOrder.Id = Cast(DataReader("SaleStandingOrderId"), TypeCode.Int32, False)
        SaleStandingOrder.OrderNumber = Cast(DataReader("OrderNumber"), TypeCode.String, False)
        SaleStandingOrder.CustomerId = Cast(DataReader("CustomerId"), TypeCode.String, False)
        SaleStandingOrder.WeekFrom = Cast(DataReader("WeekFrom"), TypeCode.Int32, False)
        SaleStandingOrder.WeekTo = Cast(DataReader("WeekTo"), TypeCode.Int32, False)
        SaleStandingOrder.IsActive = Cast(DataReader("IsActive"), TypeCode.Boolean, False)
        SaleStandingOrder.Comments = Cast(DataReader("Comments"), TypeCode.String, False)
        SaleStandingOrder.CreatedBy = Cast(DataReader("CreatedBy"), TypeCode.String, False)
        SaleStandingOrder.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)
        SaleStandingOrder.ModifiedBy = Cast(DataReader("ModifiedBy"), TypeCode.String, False)
        SaleStandingOrder.DateModified = Cast(DataReader("DateModified"), TypeCode.DateTime, False)
        SaleStandingOrder.CarrierId = Cast(DataReader("CarrierId"), TypeCode.String, False)
        SaleStandingOrder.FinalCustomerId = Cast(DataReader("FinalCustomerId"), TypeCode.Int32, False)

        ' Lines and weekdays are loaded by the order id just read, so Id has to be set before
        ' these calls.
        SaleStandingOrder.Lines = Me.GetSaleStandingOrderLines(SaleStandingOrder.Id)
        SaleStandingOrder.Days = Me.GetSaleStandingOrderWeekDays(SaleStandingOrder.Id)
        Return SaleStandingOrder
    End Function

    ''' <summary>
    ''' Returns all lines of an order, or an empty list if it has none; errors are rethrown. The
    ''' query has no ORDER BY, so the line order can differ from one load to the next.
    ''' </summary>
    Public Function GetSaleStandingOrderLines(ByVal SaleStandingOrderId As Integer) As List(Of SaleStandingOrderLine)
        Dim SaleStandingOrderLines As List(Of SaleStandingOrderLine)
        Dim Connection As SqlClient.SqlConnection
        Dim Command As SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader = Nothing
        Dim SQL As String

        SaleStandingOrderLines = New List(Of SaleStandingOrderLine)
        Connection = New SqlClient.SqlConnection(ConnString)
        Command = New SqlClient.SqlCommand

        ' The alias repeats the order id under the name StandingOrderId, and * still supplies the
        ' original SaleStandingOrderId column.
        SQL = "SELECT SaleStandingOrderId AS StandingOrderId, * FROM tblSaleStandingOrderLines " &
            " WHERE SaleStandingOrderId = " & SaleStandingOrderId.ToString

        Connection.Open()
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.CommandText = SQL
        Try
            DataReader = Command.ExecuteReader()
            Do While DataReader.Read()
                SaleStandingOrderLines.Add(LoadSaleStandingOrderLine(DataReader))
            Loop
        Catch ex As Exception
            SaleStandingOrderLines = Nothing
            Throw
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return SaleStandingOrderLines
    End Function

    ''' <summary>
    ''' Returns the stored weekday values of an order, or an empty list when it has none. There is
    ''' no ORDER BY, so the days are not guaranteed to be sorted.
    ''' </summary>
    Public Function GetSaleStandingOrderWeekDays(ByVal SaleStandingOrderId As Integer) As List(Of Integer)
        Dim SaleStandingOrderWeekDays As List(Of Integer)
        Dim Connection As SqlClient.SqlConnection
        Dim Command As SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader = Nothing
        Dim SQL As String

        SaleStandingOrderWeekDays = New List(Of Integer)
        Connection = New SqlClient.SqlConnection(ConnString)
        Command = New SqlClient.SqlCommand

        SQL = "SELECT * FROM tblSaleStandingOrdersAndWeekDays " &
            " WHERE SaleStandingOrderId = " & SaleStandingOrderId.ToString

        Connection.Open()
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.CommandText = SQL
        Try
            DataReader = Command.ExecuteReader()
            Do While DataReader.Read()
                ' The Object from the reader is converted implicitly to Integer when added. A NULL
                ' WeekDay cannot be converted, and that failure is rethrown from the Catch.
                SaleStandingOrderWeekDays.Add(DataReader("WeekDay"))
            Loop
        Catch ex As Exception
            SaleStandingOrderWeekDays = Nothing
            Throw ex
        Finally
            If Not DataReader Is Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return SaleStandingOrderWeekDays
    End Function

#End Region

End Class
