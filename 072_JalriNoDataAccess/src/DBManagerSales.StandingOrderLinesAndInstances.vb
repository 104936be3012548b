' Builds sale standing-order lines from data readers and fills each one with its product, customer
' name, weekly day allocations and attached line products through further queries. It also turns a
' table of scheduled standing-order instances into saved sale orders. LoadSaleStandingOrderLine is
' the hub: it maps the row's columns, then calls GetSaleStandingOrderLineDays and
' GetSaleStandingOrderLinesProducts with the line id it just read, so each loaded line costs extra
' database round trips. Two helpers join recipe ids into a comma-separated string for the products
' manager. Each query method opens its own connection and closes it in a Finally block.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Tools
Imports JalriNo.Products.DataAccess

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "Methods"

#Region "Private Methods"

    ''' <summary>
    ''' Maps one row into a SaleStandingOrderLine. The reader must be positioned on a row from a
    ''' query that returns every column named below. The caller's reader stays open while the nested
    ''' lookups run on their own connections.
    ''' </summary>
    Private Function LoadSaleStandingOrderLine(ByVal DataReader As System.Data.IDataReader) As SaleStandingOrderLine

        Dim oSaleStandingOrderLine As New SaleStandingOrderLine

        ' Each call creates its own managers on the same connection string, so loading many lines
        ' repeats this setup for every row.
        Dim oDBManagerFlowers As New Flowers.DataAccess.DBManagerFlowers(ConnString)
        Dim oDBManagerProducts As New Products.DataAccess.DBManagerProducts(ConnString)
        Dim oDBManagerCustomers As New DBManagerCustomers(ConnString)

        oSaleStandingOrderLine.Id = Cast(DataReader.Item("SaleStandingOrderLineId"), TypeCode.Int32)
        oSaleStandingOrderLine.StandingOrderId = Cast(DataReader.Item("StandingOrderId"), TypeCode.Int32)

        ' The product comes from a separate lookup keyed by the row's RecipeId, not from the row
        ' itself; the Box assignment further down relies on this returned product.
        oSaleStandingOrderLine.Product = oDBManagerProducts.GetThinProduct(DataReader.Item("RecipeId"))
        oSaleStandingOrderLine.BoxCode = Cast(DataReader.Item("BoxCode"), TypeCode.String)
        oSaleStandingOrderLine.Pack = Cast(DataReader.Item("Pack"), TypeCode.Int32)
        oSaleStandingOrderLine.PackUnit = DataReader.Item("PackUnit")
        oSaleStandingOrderLine.Price = DataReader.Item("Price")
        oSaleStandingOrderLine.Boxes = DataReader.Item("Boxes")
        oSaleStandingOrderLine.Stems = Cast(DataReader.Item("Stems"), TypeCode.Int32)
        ' The full-equivalent box count is derived from Boxes and BoxCode, so both must be set
        ' before this line runs.
        oSaleStandingOrderLine.Product.Box.FullEquivalent = Convert.ToInt32(oDBManagerProducts.GetFullEquivalentBoxes(oSaleStandingOrderLine.Boxes, oSaleStandingOrderLine.BoxCode).Value)


        oSaleStandingOrderLine.SaleStandingOrderId = Cast(DataReader.Item("SaleStandingOrderId"), TypeCode.Int32)

        ' The cost is read as a Double and rounded by CInt, which rounds halves to the nearest
        ' even number: 2.5 becomes 2 and 3.5 becomes 4.
        oSaleStandingOrderLine.CostUnit = CInt(CDbl(DataReader.Item("CostUnit")))

        oSaleStandingOrderLine.CustomerId = CInt(Cast(DataReader.Item("CustomerId"), TypeCode.Int32))
        oSaleStandingOrderLine.CreationDate = Cast(DataReader.Item("DateCreated"), TypeCode.DateTime)

        oSaleStandingOrderLine.UPC = Cast(DataReader.Item("UPCNumber"), TypeCode.String)
        oSaleStandingOrderLine.RetailPrice = Cast(DataReader.Item("RetailPrice"), TypeCode.String)
        oSaleStandingOrderLine.PullDate = Cast(DataReader.Item("PullDate"), TypeCode.String)
        oSaleStandingOrderLine.Slot = Cast(DataReader.Item("SlotNumber"), TypeCode.String)
        oSaleStandingOrderLine.Reference = Cast(DataReader.Item("Reference"), TypeCode.String)
        ' A CustomerId of -1 means no customer, so no name lookup is made and CustomerName keeps
        ' its default.
        If oSaleStandingOrderLine.CustomerId <> -1 Then
            oSaleStandingOrderLine.CustomerName = oDBManagerCustomers.GetCustomerName(oSaleStandingOrderLine.CustomerId)
        End If

        ' Days and line products are queried with the Id assigned at the top, so that assignment
        ' must come first.
        oSaleStandingOrderLine.Days = GetSaleStandingOrderLineDays(oSaleStandingOrderLine.Id, POTypes.Sale)

        oSaleStandingOrderLine.VendorId = Cast(DataReader.Item("VendorId"), TypeCode.Int32)
        oSaleStandingOrderLine.SequenceNumber = Cast(DataReader.Item("SequenceNumber"), TypeCode.Int32)

        oSaleStandingOrderLine.SaleStandingOrderLinesProducts = GetSaleStandingOrderLinesProducts(oSaleStandingOrderLine.Id)

        Return oSaleStandingOrderLine

    End Function
    ''' <summary>
    ''' Returns the products attached to one line, in reader order. An empty list means the line has
    ''' none. Errors are rethrown after the connection is released.
    ''' </summary>
    Public Function GetSaleStandingOrderLinesProducts(ByVal SaleStandingOrderLineId As Integer) As List(Of BusinessEntities.SaleStandingOrderLineProduct)

        Dim returnList As New List(Of BusinessEntities.SaleStandingOrderLineProduct)

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader
        Dim sql As String

        ' The id is an Integer, so the concatenated filter can only hold a number.
        sql = "SELECT * FROM tblSaleStandingOrderLinesProducts WHERE SaleStandingOrderLineId = " & SaleStandingOrderLineId.ToString

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = sql

        Try
            dr = cmd.ExecuteReader()
            While (dr.Read())
                Dim bill As New SaleStandingOrderLineProduct
                bill = LoadSaleStandingOrderLineProduct(dr)
                returnList.Add(bill)
            End While
        Catch ex As Exception
            ' The list is cleared before rethrowing, so callers never receive a partial list
            ' alongside the exception.
            returnList = Nothing
            Throw ex
        Finally
            ' The reader may still be Nothing if ExecuteReader failed, hence the check before
            ' closing.
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return returnList

    End Function
    ''' <summary>
    ''' Maps one row of the line-products table. Comments, UPC and slot fields are kept as strings,
    ''' exactly as stored.
    ''' </summary>
    Protected Function LoadSaleStandingOrderLineProduct(ByVal DataReader As System.Data.IDataReader) As SaleStandingOrderLineProduct

        Dim sale As New SaleStandingOrderLineProduct

        sale.Id = Cast(DataReader.Item("SaleStandingOrderLineProductId"), TypeCode.Int32)
        sale.SaleStandingOrderLineId = Cast(DataReader.Item("SaleStandingOrderLineId"), TypeCode.Int32)
        sale.RecipeId = Cast(DataReader.Item("RecipeId"), TypeCode.Int32)
        sale.ComboId = Cast(DataReader.Item("ComboId"), TypeCode.Int32)
        sale.Quantity = Cast(DataReader.Item("Quantity"), TypeCode.Int32)
        sale.UpcName = Cast(DataReader.Item("UpcName"), TypeCode.String)
        sale.UpcNumber = Cast(DataReader.Item("UpcNumber"), TypeCode.String)
        sale.PullDate = Cast(DataReader.Item("PullDate"), TypeCode.String)
        sale.RetailPrice = Cast(DataReader.Item("RetailPrice"), TypeCode.String)
        sale.SlotNumber = Cast(DataReader.Item("SlotNumber"), TypeCode.String)
        sale.Comments = Cast(DataReader.Item("Comments"), TypeCode.String)
        sale.CreationDate = Cast(DataReader.Item("DateCreated"), TypeCode.DateTime)
        sale.SequenceNumber = Cast(DataReader.Item("SequenceNumber"), TypeCode.Int32)
        sale.AlternativeUPCName = Cast(DataReader.Item("AlternativeUPCName"), TypeCode.String)
        Return sale

    End Function

    ''' <summary>
    ''' Loads the per-weekday box allocations of a line. Unlike the products query, a failure here
    ''' is not rethrown: the method returns Nothing, so callers must allow for a null Days list.
    ''' </summary>
    Public Function GetSaleStandingOrderLineDays(ByVal SaleStandingOrderLineId As Integer, ByVal Type As POTypes) As List(Of PurchaseStandingOrderLineDay)

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader
        Dim sql As String
        Dim returnList As New List(Of PurchaseStandingOrderLineDay)
        Select Case Type
            Case POTypes.Sale
                ' The alias adds StandingOrderLineDayId, but the loader reads the original
                ' SaleStandingOrderLineDayId column, which the * still returns.
                sql = "SELECT SaleStandingOrderLineDayId AS StandingOrderLineDayId, * FROM tblSaleStandingOrderLinesAndDays  WHERE SaleStandingOrderLineId = " & SaleStandingOrderLineId.ToString
            Case POTypes.Purchase
                ' Purchase runs the same query against the sale days table; any other POTypes
                ' value leaves sql unset.
                sql = "SELECT SaleStandingOrderLineDayId AS StandingOrderLineDayId, * FROM tblSaleStandingOrderLinesAndDays  WHERE SaleStandingOrderLineId = " & SaleStandingOrderLineId.ToString
        End Select
        cn.Open()
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = sql
        Try
            dr = cmd.ExecuteReader()
            While (dr.Read())
                returnList.Add(LoadSaleStandingOrderLineDay(dr))
            End While
        Catch ex As Exception
            returnList = Nothing
        Finally
            ' The reader is closed and disposed only when it exists and is still open.
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return returnList

    End Function

    Protected Function LoadSaleStandingOrderLineDay(ByVal DataReader As System.Data.IDataReader) As PurchaseStandingOrderLineDay

        Dim StandingOrderLineDay As New PurchaseStandingOrderLineDay

        StandingOrderLineDay.StandingOrderLineDayId = Cast(DataReader.Item("SaleStandingOrderLineDayId"), TypeCode.Int32)
        StandingOrderLineDay.StandingOrderLineId = Cast(DataReader.Item("SaleStandingOrderLineId"), TypeCode.Int32)
        StandingOrderLineDay.DayOfWeek = Cast(DataReader.Item("DayOfWeek"), TypeCode.Int32)
        StandingOrderLineDay.Boxes = Cast(DataReader.Item("Boxes"), TypeCode.Int32)

        Return StandingOrderLineDay

    End Function

    ''' <summary>
    ''' The -1 sentinel yields an empty string without creating a database call; any other id is
    ''' looked up by the customers manager.
    ''' </summary>
    Public Function GetCustomerName(ByVal CustomerID As Integer) As String
        Dim oDBManagerCustomers As New DBManagerCustomers(ConnString)
        If (String.IsNullOrEmpty(CustomerID) Or CustomerID = -1) Then
            Return ""
        Else
            Return oDBManagerCustomers.GetCustomerName(CustomerID)
        End If
    End Function

    Public Function GetCustomerGroup(ByVal CustomerID As Integer) As String
        Dim oDBManagerCustomers As New DBManagerCustomers(ConnString)
        If (String.IsNullOrEmpty(CustomerID) Or CustomerID = -1) Then
            ' For the -1 sentinel the group is returned as the string "-1", which mirrors the
            ' numeric sentinel.
            Return "-1"
        Else
            Return oDBManagerCustomers.GetCustomerGroup(CustomerID)
        End If
    End Function

    ''' <summary>
    ''' Resolves order line ids to their recipes and returns the activated products for them. One
    ''' reader is opened per id on a shared connection, so each reader must be closed before the
    ''' next ExecuteReader.
    ''' </summary>
    Public Function GetSaleStandingOrderLinesProducts(ByVal LineIds As List(Of Integer)) As List(Of JalriNo.Products.BusinessEntities.Product)

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader
        Dim sql As String
        Dim ProductRecipeIds As String

        cn.Open()
        cmd.Connection = cn
        sql = "  SELECT * "
        sql &= " FROM tblOrderLines "
        sql &= " WHERE LineId = <LineId>"

        Try
            For Each Id As Integer In LineIds
                cmd.CommandText = sql.Replace("<LineId>", Id.ToString)

                dr = cmd.ExecuteReader()
                If dr.Read Then
                    ' Only the first row for each LineId is used; ids with no row add nothing. For
                    ' ids 7 and 8 with recipes 5 and 9 the string becomes "5,9,".
                    ProductRecipeIds += dr.Item("RecipeId") & ","
                End If
                dr.Close()
            Next

            ' Drops the trailing comma, turning "5,9," into "5,9". This needs at least one recipe
            ' collected, because the string is Nothing otherwise.
            ProductRecipeIds = Left(ProductRecipeIds, ProductRecipeIds.Length - 1)

            Dim returnList As New List(Of Product)
            ' This manager takes its connection string from the ConnString app setting rather than
            ' this instance's ConnString.
            Dim dbManag As New DBManagerProducts(System.Configuration.ConfigurationManager.AppSettings("ConnString"))
            Dim Filter As Boolean = True
            returnList = dbManag.GetActivatedProductsByProductIds(ProductRecipeIds, Filter, "")
            Return returnList
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same product lookup as above, but the recipe ids are given directly, so no order lines are
    ''' read.
    ''' </summary>
    Public Function GetSaleStandingOrderLinesProductsFromSearchProduct(ByVal ProductRecipeIds As List(Of Integer)) As List(Of JalriNo.Products.BusinessEntities.Product)
        Dim oDBManagerProducts As New DBManagerProducts(ConnString)
        Try
            Dim CadrecipeIds As String
            For Each prod In ProductRecipeIds
                CadrecipeIds = CadrecipeIds & prod & ","
            Next

            Dim returnList As New List(Of Product)
            Dim Filter As Boolean = True
            ' Trims the trailing comma the loop leaves; ids 3 and 4 give "3,4," and then "3,4". An
            ' empty input list leaves the string Nothing here.
            CadrecipeIds = Left(CadrecipeIds, CadrecipeIds.Length - 1)
            returnList = oDBManagerProducts.GetActivatedProductsByProductIds(CadrecipeIds, Filter, "")
            Return returnList
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Expands scheduled rows into sale orders, one per row inside its standing order's week range,
    ''' and saves them all. Rows that already carry an OrderId are merged with the saved order, so
    ''' existing orders are updated rather than duplicated.
    ''' </summary>
    Public Function CreateSaleStandingOrderInstances(ByVal dtSaleStandingOrderInstances As DataTable, ByVal userName As String) As List(Of SaleOrder)
        Dim SaleOrders As New List(Of SaleOrder)
        Dim SaleStandingOrderId As Integer
        Dim SaleOrderId As Nullable(Of Integer)
        Dim dtSaleStandingOrder As DataTable
        Dim colSelectedColumns As New List(Of String)
        colSelectedColumns.Add("SaleStandingOrderId")
        ' Reduces the rows to one per standing order so each header is loaded only once.
        dtSaleStandingOrder = SystemData.Data.SelectDistinctRows(dtSaleStandingOrderInstances, colSelectedColumns)

        For Each row As DataRow In dtSaleStandingOrder.Rows
            SaleStandingOrderId = CInt(row("SaleStandingOrderId"))
            Dim StandingOrder As SaleStandingOrder = GetSaleStandingOrders(SaleStandingOrderId)
            ' Rows are taken in WeeklyCalendarId then WeekDay order, so orders are built
            ' chronologically within each standing order.
            Dim rows() As DataRow = dtSaleStandingOrderInstances.Select("SaleStandingOrderId=" & SaleStandingOrderId.ToString, "WeeklyCalendarId, WeekDay ASC")
            For Each oSaleStandingOrderInstance As DataRow In rows
                ' The range is inclusive at both ends: with WeekFrom 10 and WeekTo 12, weeks 10 to
                ' 12 are kept and week 13 is skipped.
                If StandingOrder.WeekFrom <= oSaleStandingOrderInstance("WeeklycalendarId") And StandingOrder.WeekTo >= oSaleStandingOrderInstance("WeeklycalendarId") Then
                    ' A null OrderId means no order exists yet for this date, so the instance is
                    ' built as a new order.
                    If IsDBNull(oSaleStandingOrderInstance("OrderId")) Then
                        SaleOrderId = Nothing
                    Else
                        SaleOrderId = Convert.ToInt32(oSaleStandingOrderInstance("OrderId"))
                    End If
                    Dim SaleOrder As SaleOrder = BuildSaleStandingOrderInstance(StandingOrder, Convert.ToDateTime(oSaleStandingOrderInstance("DueDate")), Cast(SaleOrderId, TypeCode.Int32, True), userName)
                    If SaleOrderId.HasValue Then
                        Dim RealSaleOrder As SaleOrder = GetSaleOrder(SaleOrderId.Value, String.Empty)
                        ' The order built from the standing order is combined with the stored one
                        ' fetched by its id, and the merged result replaces it in the list.
                        SaleOrder = MergeSaleStandingOrderInstances(SaleOrder, RealSaleOrder)
                    End If
                    SaleOrders.Add(SaleOrder)
                End If
            Next
        Next

        ' Saving starts only after every standing order has been expanded, so nothing is written
        ' unless the whole building loop finishes.
        For Each SaleOrder As SaleOrder In SaleOrders
            SaleOrder = SaveSaleOrderFixed(SaleOrder)
        Next
        Return SaleOrders
    End Function
#End Region

#End Region

End Class
