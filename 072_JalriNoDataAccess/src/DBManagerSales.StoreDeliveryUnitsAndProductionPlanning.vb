' Reads and updates store delivery units, sales units, special orders, forecast sale orders and
' production planning data. The query methods open a connection from ConnString and build SQL text
' in which a date range runs from the first day at 00:00 to the last day at 23:59, formatted
' yyyyMMdd. The delivery-date helpers get a weekday from DBManagerCustomers and turn it into a
' date counted from the Sunday of the current week. The production update methods loop over
' work-order lines on one connection. The planning save writes the header, its lines and their
' flower and hardgood rows in one transaction, using each new Id to link the children.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports GalviNor.Core
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports GalviNorAzure
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Infra
Imports JalriNo.Integration.Core
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.General.DataAccess

Partial Public Class DBManagerSales
    Inherits JalriNo.Common.DataAccess.DBManagerCommon
    ''' <summary>
    ''' Sums Bunches times Boxes over order lines whose store order belongs to StoreId and has
    ''' EstimatedDelivery within the day range; the join on CustomerId = StoreId keeps only the
    ''' boxes assigned to that store. For example, a line with 4 bunches and 3 boxes for the store
    ''' adds 12. Returns Nothing when no row matches, because SUM then yields NULL.
    ''' </summary>
    Public Function GetStoreEstimatedDeliveryUnitsBySlot(ByVal StoreId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal Slot As String) As Decimal?

        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Units As Decimal? = Nothing

        Connection.Open()
        Command.Connection = Connection

        '********************************************

        Try
            Command.CommandText = " SELECT SUM(tblOrderLines.Bunches * tblOrderLinesAndCustomers.Boxes) AS Units  " &
            " FROM tblOrderLines INNER JOIN " &
            " tblOrderLinesAndCustomers ON tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId INNER JOIN " &
            " tblStoreOrders ON tblOrderLines.OrderId = tblStoreOrders.OrderId AND tblOrderLinesAndCustomers.CustomerId = tblStoreOrders.StoreId " &
            " WHERE tblStoreOrders.StoreId = " & StoreId.ToString() &
            " AND tblStoreOrders.EstimatedDelivery >='" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'" &
            " AND tblStoreOrders.EstimatedDelivery <='" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'" &
            " AND  RTRIM(tblOrderLines.Slot) = @Slot "
            ' The argument is trimmed on both sides but the column only on the right, so trailing
            ' spaces never block a match while leading spaces in the column still would.
            Command.Parameters.AddWithValue("@Slot", Slot.Trim())
            Dim Value As Object = Command.ExecuteScalar()
            ' ExecuteScalar gives DBNull for an empty SUM, so this check leaves Units as Nothing
            ' instead of letting the cast fail.
            If Value IsNot Nothing AndAlso Value IsNot DBNull.Value Then
                Units = DirectCast(Value, Decimal?)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on success and on failure, so the connection is released either way.
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
        '*******************

        Return Units

    End Function

    ''' <summary>
    ''' Same shape as the estimated-delivery query but against daily sales: sums QuantitySold for
    ''' the store whose BuyerItemCode matches the slot. DateFrom equal to DateTo covers that one
    ''' whole day. Returns Nothing when no rows match.
    ''' </summary>
    Public Function GetStoreSalesUnitsBySlot(ByVal StoreId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal Slot As String) As Decimal?

        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Units As Decimal? = Nothing

        Connection.Open()
        Command.Connection = Connection

        '********************************************

        Try
            Command.CommandText = " SELECT SUM(QuantitySold) AS Units " &
            " FROM tblVendorManagementGroupStoreDailySales " &
            " WHERE StoreId = " & StoreId.ToString() &
            " AND DateSold >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'" &
            " AND DateSold <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'" &
            " AND  RTRIM(BuyerItemCode) = @Slot "
            Command.Parameters.AddWithValue("@Slot", Slot.Trim())
            Dim Value As Object = Command.ExecuteScalar()
            If Value IsNot Nothing AndAlso Value IsNot DBNull.Value Then
                Units = DirectCast(Command.ExecuteScalar(), Decimal?)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
        '*******************

        Return Units

    End Function


    ''' <summary>
    ''' Sums Units of approved special-order lines shipped to StoreId with DeliveryDate in the day
    ''' range. A line counts only when its UPC is mapped in the given customer group to a category
    ''' item whose BuyerItemCode equals the slot.
    ''' </summary>
    Public Function GetSpecialOrderLinesUnits(ByVal CustomerGroupId As Integer, ByVal StoreId As Integer, ByVal Slot As String, ByVal DeliveryDateFrom As Date, ByVal DeliveryDateTo As Date) As Decimal?
        Dim SpecialOrderLines As New List(Of SpecialOrderLine)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Connection.Open()
        Command.Connection = Connection
        ' The slot is inlined through FormatSQLString here rather than passed as a parameter, and
        ' only the column side is trimmed.
        Command.CommandText = " SELECT SUM(Units) AS Units FROM tblSpecialOrderLines" &
        " INNER JOIN tblSpecialOrders ON " &
        " tblSpecialOrderLines.SpecialOrderId = tblSpecialOrders.SpecialOrderId" &
        " INNER JOIN tblCustomerGroupUPCProducts" &
        " ON  tblSpecialOrderLines.UPC = tblCustomerGroupUPCProducts.UPC" &
        " AND tblCustomerGroupUPCProducts.CustomerGroupId = " & CustomerGroupId.ToString &
        " INNER JOIN tblCustomerGroupProductCategoryItems" &
        " ON  tblCustomerGroupUPCProducts.CustomerGroupProductCategoryItemId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryItemId " &
        " WHERE tblSpecialOrders.ShipToId =  " & StoreId.ToString &
        " AND " &
        " tblSpecialOrders.DeliveryDate >= '" & DeliveryDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'" &
        " AND " &
        " tblSpecialOrders.DeliveryDate <= '" & DeliveryDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'" &
        " AND " &
        " RTRIM(tblCustomerGroupProductCategoryItems.BuyerItemCode) = " & FormatSQLString(Slot) &
        " AND tblSpecialOrders.Approved IS NOT NULL "
        Try
            ' The raw scalar, which may be DBNull when nothing matches, is handed to TryParse for
            ' conversion to Decimal.
            Return TryParse(Command.ExecuteScalar(), TypeCode.Decimal, True)
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the store's previous estimated delivery date before CurrentDate, or Nothing when
    ''' DBManagerCustomers finds no previous delivery weekday. The time of day of CurrentDate is
    ''' carried into the result.
    ''' </summary>
    Public Function GetPreviousStoreEstimatedDelivery(ByVal StoreId As Integer, ByVal CurrentDate As Date) As Date?
        Dim DBCustomers As New DBManagerCustomers(ConnString)
        Dim CustomerPreviousEstimatedDeliveryDay As DayOfWeek? = DBCustomers.GetCustomerPreviousEstimatedDeliveryDay(StoreId, CurrentDate.DayOfWeek)
        If CustomerPreviousEstimatedDeliveryDay IsNot Nothing Then
            ' DayOfWeek counts Sunday as 0, so subtracting it lands on the Sunday of the current
            ' week, e.g. Wednesday (3) goes back 3 days.
            Dim PreviousDate As Date? = CurrentDate.AddDays(CurrentDate.DayOfWeek() * -1)
            ' On Wednesday, a previous day of Monday (1) gives Sunday plus 1, the Monday of this
            ' week. Friday (5), or the same weekday, gives Sunday plus 5 minus 7, the Friday of
            ' last week.
            If CustomerPreviousEstimatedDeliveryDay < CurrentDate.DayOfWeek Then
                Return PreviousDate.Value.AddDays(CustomerPreviousEstimatedDeliveryDay)
            Else
                Return PreviousDate.Value.AddDays(CustomerPreviousEstimatedDeliveryDay).AddDays(-7)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Mirror of the previous-delivery helper: returns the store's next estimated delivery date
    ''' after CurrentDate, or Nothing when no next weekday is found.
    ''' </summary>
    Public Function GetNextStoreEstimatedDelivery(ByVal StoreId As Integer, ByVal CurrentDate As Date) As Date?
        Dim DBCustomers As New DBManagerCustomers(ConnString)
        Dim CustomerNextEstimatedDeliveryDay As DayOfWeek? = DBCustomers.GetCustomerNextEstimatedDeliveryDay(StoreId, CurrentDate.DayOfWeek)
        If CustomerNextEstimatedDeliveryDay IsNot Nothing Then
            Dim PreviousDate As Date? = CurrentDate.AddDays(CurrentDate.DayOfWeek() * -1)
            ' On Wednesday (3), a next day of Friday (5) gives the Friday of this week. Monday
            ' (1), or the same weekday, gives Sunday plus 1 plus 7, the Monday of next week.
            If CustomerNextEstimatedDeliveryDay > CurrentDate.DayOfWeek Then
                Return PreviousDate.Value.AddDays(CustomerNextEstimatedDeliveryDay)
            Else
                Return PreviousDate.Value.AddDays(CustomerNextEstimatedDeliveryDay).AddDays(7)
            End If
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Finds the sale order linked through tblForecastDailySaleOrders with a DueDate on the given
    ''' day. Only the first row read is loaded; the query has no ORDER BY, so which order comes
    ''' first when several match is not fixed. Returns Nothing when none match.
    ''' </summary>
    Public Function GetForecastDailyRelatedSaleOrder(ByVal DueDate As Date) As SaleOrder
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Reader As SqlClient.SqlDataReader

        Dim SQL As String =
        "SELECT tblOrders.* " &
        "FROM tblOrders INNER JOIN tblForecastDailySaleOrders ON tblOrders.OrderId = tblForecastDailySaleOrders.OrderId "
        SQL += " WHERE tblForecastDailySaleOrders.DueDate >='" & (DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & " 00:00' AND tblForecastDailySaleOrders.DueDate <= '" & (DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & " 23:59'"

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SQL

        '********************************************
        Try
            Reader = Command.ExecuteReader()

            If Reader.Read Then
                ' Finally runs only after LoadSaleOrder has consumed the row, so the reader is
                ' still open while loading.
                Return LoadSaleOrder(Reader, "")
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' Reader stays Nothing if ExecuteReader itself threw, hence the check before closing.
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        '*******************

    End Function

    ''' <summary>
    ''' For each work-order line, recomputes the total BoxesToProduce across every production
    ''' work-order line for the same sale order line and writes it to BoxesToProduced. For example,
    ''' two work orders with 5 boxes each for one sale line store 10. Because the total is
    ''' recomputed rather than added, repeated calls give the same value. Each line's read and
    ''' update run without a transaction.
    ''' </summary>
    Public Sub UpdateBoxesToProduction(ByVal ProductionWorkOrder As ProductionWorkOrder)
        Dim CreateTransaction As Boolean = False
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim BoxesToProduce As Integer

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            ' Allows 300 seconds per statement.
            Command.CommandTimeout = 300

            For Each ProductionWorkOrderLine In ProductionWorkOrder.Lines
                ' ISNULL makes a sale line with no work-order lines yield 0, so the UPDATE writes
                ' 0 rather than failing on DBNull.
                Command.CommandText = "SELECT ISNULL(SUM(BoxesToProduce),0) FROM tblProductionWorkOrderLines " &
                    " WHERE OrderLineId = " & ProductionWorkOrderLine.SaleOrderLine.Id.ToString & ""
                BoxesToProduce = Command.ExecuteScalar()

                Command.CommandText = " UPDATE tblOrderLines SET BoxesToProduced = " & BoxesToProduce.ToString &
                    " WHERE LineId = " & ProductionWorkOrderLine.SaleOrderLine.Id.ToString &
                    ""
                Command.ExecuteNonQuery()

            Next
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Same recomputation as UpdateBoxesToProduction, but the summed BoxesToProduce is written into
    ''' both BoxesToProduced and BoxesProduced.
    ''' </summary>
    Public Sub UpdateBoxesProduced(ByVal ProductionWorkOrder As ProductionWorkOrder)
        Dim CreateTransaction As Boolean = False
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim BoxesProduced As Integer

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.CommandTimeout = 300

            For Each ProductionWorkOrderLine In ProductionWorkOrder.Lines
                Command.CommandText = "SELECT ISNULL(SUM(BoxesToProduce),0) FROM tblProductionWorkOrderLines " &
                    " WHERE OrderLineId = " & ProductionWorkOrderLine.SaleOrderLine.Id.ToString & ""
                BoxesProduced = Command.ExecuteScalar()

                Command.CommandText = " UPDATE tblOrderLines SET BoxesToProduced = " & BoxesProduced.ToString & " , BoxesProduced = " & BoxesProduced.ToString &
                    " WHERE LineId = " & ProductionWorkOrderLine.SaleOrderLine.Id.ToString &
                    ""
                Command.ExecuteNonQuery()

            Next
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the ids of the customer's orders whose DueDate is today or later, taking today from
    ''' the local clock starting at 00:00, ordered by InvoiceId ascending. An empty list means no
    ''' such orders.
    ''' </summary>
    Public Function GetLocalSaleOrderIds(ByVal CustomerId As Integer) As List(Of Integer)
        Dim DB As New DBManagerCustomers(ConnString)
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim SaleOrderIds As New List(Of Integer)
        Dim ReaderMain As SqlClient.SqlDataReader

        Dim SQLMain As String = " SELECT OrderId FROM tblOrders "
        SQLMain += " WHERE CustomerId = " & CustomerId.ToString
        SQLMain += " AND DueDate >= '" & Now().ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
        SQLMain += " ORDER BY InvoiceId ASC "

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SQLMain
        ReaderMain = Command.ExecuteReader()
        While ReaderMain.Read
            ' The field is converted through Integer.Parse rather than read as a typed integer.
            SaleOrderIds.Add(Integer.Parse(ReaderMain("OrderId")))
        End While
        ReaderMain.Close()
        Connection.Close()
        Connection.Dispose()
        Command.Dispose()
        Return SaleOrderIds

    End Function

    'Agrego exteder creacion de orden para que tome en cuenta el detalle de flores y accesorios

    Public Sub SaveProductionPlanningOrdersAndProductionPlanningOrderLInesFlowers(ByVal ProductionPlanningOrder As ProductionPlanningOrder)
        ' Saves a planning order, then each of its lines, each line's flower and hardgood details,
        ' and marks each line's sale order as released, all inside one transaction. A Nothing
        ' argument does nothing.
        Dim Command As New SqlClient.SqlCommand
        Command.Connection = New SqlClient.SqlConnection(ConnString)
        Try
            If ProductionPlanningOrder IsNot Nothing Then
                Command.Connection.Open()
                Command.Transaction = Command.Connection.BeginTransaction

                Dim NewProductionPlanningOrder As ProductionPlanningOrder
                ' SaveEntity returns the saved header, whose Id the lines need.
                NewProductionPlanningOrder = SaveEntity(ProductionPlanningOrder, Command.Transaction)

                If ProductionPlanningOrder.ProductionPlanningOrderLines.Count > 0 Then

                    ' The loop walks the lines of the object returned by SaveEntity, while the
                    ' guard above checks the count on the argument.
                    For Each Line As ProductionPlanningOrderLine In NewProductionPlanningOrder.ProductionPlanningOrderLines

                        ' The parent Id must be set before saving so the line row references the
                        ' new header; the same holds for flowers and hardgoods with NewLine.Id.
                        Line.ProductionPlanningOrderId = NewProductionPlanningOrder.Id

                        Dim NewLine As ProductionPlanningOrderLine = SaveEntity(Line, Command.Transaction)

                        For Each LineFlower In Line.ProductionPlanningOrderLinesFlower
                            LineFlower.ProductionPlanningOrderLineId = NewLine.Id
                            SaveEntity(LineFlower, Command.Transaction)
                        Next


                        For Each LineHardgood In Line.ProductionPlanningOrderLinesHardgood

                            LineHardgood.ProductionPlanningOrderLineId = NewLine.Id

                            SaveEntity(LineHardgood, Command.Transaction)

                        Next

                        Dim SQLcommand As String

                        ' Runs once per line, so an order referenced by several lines is set to
                        ' released repeatedly, with the same result.
                        SQLcommand = " UPDATE tblOrders SET released=1 WHERE orderId=" & Line.OrderId.ToString

                        ExecuteNonQuery(SQLcommand, Command)

                    Next

                End If

                ' Reached only when every save succeeded. An exception skips the commit, and
                ' closing the connection then discards the uncommitted work.
                Command.Transaction.Commit()

            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Command.Connection.State = ConnectionState.Open Then
                Command.Connection.Close()
            End If
            Command.Connection.Dispose()
            Command.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns planning lines for ReferenceLineId whose planning order has DatePlanned equal to the
    ''' given value. This is an equality test, not the 00:00 to 23:59 range used by the other
    ''' queries. SELECT * over the join passes columns of both tables to GetEntities.
    ''' </summary>
    Public Function GetSaleOrderLinesProductionPlanning(ByVal ReferenceLineId As Integer, ByVal DatePlanned As Date) As List(Of ProductionPlanningOrderLine)
        Dim SQL As String
        SQL = "  SELECT  * from tblProductionPlanningOrderLines "
        SQL += " INNER JOIN tblProductionPlanningOrders on tblProductionPlanningOrderLines.ProductionPlanningOrderId = tblProductionPlanningOrders.ProductionPlanningOrderId"
        SQL += " WHERE ReferenceLineId=" & FormatSQLString(ReferenceLineId)

        SQL += " AND tblProductionPlanningOrders.DatePlanned=" & FormatSQLString(DatePlanned)

        Return GetEntities(Of ProductionPlanningOrderLine)(SQL)
    End Function
    ''' <summary>
    ''' Matches flower rows of one planning line by type and color. Grade and variety filter only
    ''' when supplied, so Nothing means any value rather than NULL only.
    ''' </summary>
    Public Function GetSaleOrderLinesProductionPlanningFlowers(ByVal ProductionPlanningOrderLineId As Integer, ByVal FlowerTypeId As Integer, ByVal FlowerGradeId As Integer?, ByVal FlowerColorId As Integer, ByVal FlowerVarietyId As Integer?) As List(Of ProductionPlanningOrderLineFlower)
        Dim SQL As String
        SQL = "  SELECT * FROM " & BuildDatabaseEntityFullName("tblProductionPlanningOrderLinesFlowers")
        SQL += " WHERE ProductionPlanningOrderLineId=" & FormatSQLString(ProductionPlanningOrderLineId)

        SQL += " AND FlowerTypeId = " & FormatSQLString(FlowerTypeId)
        SQL += " AND FlowerColorId = " & FormatSQLString(FlowerColorId)

        If FlowerGradeId IsNot Nothing Then
            SQL += " AND FlowerGradeId = " & FormatSQLString(FlowerGradeId)
        End If

        If FlowerVarietyId IsNot Nothing Then
            SQL += " AND FlowerVarietyId = " & FormatSQLString(FlowerVarietyId)
        End If

        Return GetEntities(Of ProductionPlanningOrderLineFlower)(SQL)
    End Function
    ''' <summary>
    ''' Returns the hardgood rows of one planning line for one HardgoodId; an empty list means none
    ''' are planned.
    ''' </summary>
    Public Function GetSaleOrderLinesProductionPlanningHardGoods(ByVal ProductionPlanningOrderLineId As Integer, ByVal HardgoodId As Integer) As List(Of ProductionPlanningOrderLinesHardgood)
        Dim SQL As String
        SQL = "  SELECT * FROM " & BuildDatabaseEntityFullName("tblProductionPlanningOrderLinesHardgoods")
        SQL += " WHERE ProductionPlanningOrderLineId=" & FormatSQLString(ProductionPlanningOrderLineId)
        SQL += " AND  HardgoodId=" & FormatSQLString(HardgoodId)

        Return GetEntities(Of ProductionPlanningOrderLinesHardgood)(SQL)
    End Function
End Class
