' Turns a standing-order template into a sale order for one due date, merges such an instance into
' an already saved order, and runs SQL lookups on order lines and sub-lines.
' BuildSaleStandingOrderInstance fills the header and then calls
' BuildSaleStandingOrderInstanceLines for the lines. When an existing order id is given, the
' product of each existing line is reused. MergeSaleStandingOrderInstances and FindSaleOrderLine
' pair lines by ExternalSequenceNumber, the key the builder copies from each template line's
' SequenceNumber. The other methods query tblOrders, tblOrderLines and tblOrderSubLines by PO
' number, or send sub-lines to a stored procedure that returns tracking numbers.
#Region "Imports"
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Tools
Imports JalriNo.Infra.ServiceBus
Imports GalviNorAzure.CrossCutting
Imports JalriNo.Integration.Core
Imports Newtonsoft.Json.Linq


#End Region

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    ''' <summary>
    ''' Works on the DeepClone result rather than on SavedSaleOrder. Header dates, final customer,
    ''' final PO, weekday and standing order id come from SaleOrder; every other header field keeps
    ''' its saved value. Saved lines with no incoming counterpart stay in the result, so merging
    ''' never removes a line.
    ''' </summary>
    Protected Function MergeSaleStandingOrderInstances(SaleOrder As SaleOrder, SavedSaleOrder As SaleOrder)

        Dim SaleOrderFromMerging As SaleOrder = SavedSaleOrder.DeepClone()

        SaleOrderFromMerging.FinalCustomerId = SaleOrder.FinalCustomerId
        SaleOrderFromMerging.DueDate = SaleOrder.DueDate
        SaleOrderFromMerging.DeliveryDate = SaleOrder.DeliveryDate
        SaleOrderFromMerging.FulFillmentDate = SaleOrder.FulFillmentDate
        SaleOrderFromMerging.FinalCustomerPONumber = SaleOrder.FinalCustomerPONumber
        SaleOrderFromMerging.StandingOrderDayOfWeek = SaleOrder.StandingOrderDayOfWeek
        SaleOrderFromMerging.SaleStandingOrderId = SaleOrder.SaleStandingOrderId


        For Each mergingLine In SaleOrder.Lines
            Dim savedLine As New SaleOrderLine
            savedLine = Nothing
            ' Lines are paired only by ExternalSequenceNumber. If several saved lines share a
            ' number, only the first is updated.
            savedLine = FindSaleOrderLine(SaleOrderFromMerging.Lines, mergingLine)
            If savedLine Is Nothing Then
                ' The incoming line object itself is appended, with whatever Id it carries, for
                ' example -1 from BuildSaleStandingOrderInstanceLines.
                SaleOrderFromMerging.Lines.Add(mergingLine)
            Else
                savedLine.Product = mergingLine.Product
                savedLine.ProductCategory = mergingLine.ProductCategory
                savedLine.Pack = mergingLine.Pack
                savedLine.PackUnit = mergingLine.PackUnit
                savedLine.SKU = mergingLine.SKU.ToString
                savedLine.BoxCode = mergingLine.BoxCode
                savedLine.Boxes = mergingLine.Boxes
                savedLine.Comments = mergingLine.Comments
                savedLine.UPCLabelType = mergingLine.UPCLabelType
                savedLine.SleeveCode = mergingLine.SleeveCode
                savedLine.MiscCode = mergingLine.MiscCode
                savedLine.UPCBox = mergingLine.UPCBox
                savedLine.UPCText1 = mergingLine.UPCText1
                savedLine.FoodCode = mergingLine.FoodCode
                savedLine.ProductName = mergingLine.ProductName
                savedLine.VendorCode = mergingLine.VendorCode
                savedLine.Price = mergingLine.Price
                savedLine.CustomerUnitOfMeasure = mergingLine.CustomerUnitOfMeasure
                savedLine.UPCProducts = mergingLine.UPCProducts
                savedLine.CostUnit = mergingLine.CostUnit
                savedLine.ExternalSequenceNumber = mergingLine.ExternalSequenceNumber
                ' Same rule as in BuildSaleStandingOrderInstanceLines: a CostUnit of exactly 0
                ' gives "BU", and any other value, including a negative one, gives "SM".
                If mergingLine.CostUnit = 0 Then
                    savedLine.UnitOfMeasure = "BU"
                Else
                    savedLine.UnitOfMeasure = "SM"
                End If

            End If

        Next
        Return SaleOrderFromMerging
    End Function

    ''' <summary>
    ''' Linear scan that returns the first line whose ExternalSequenceNumber equals that of
    ''' saleOrderLineToFind. It returns Nothing for an empty list or when no line matches.
    ''' </summary>
    Protected Function FindSaleOrderLine(saleOrderLines As List(Of SaleOrderLine), saleOrderLineToFind As SaleOrderLine) As SaleOrderLine

        Try
            For Each saleLine In saleOrderLines
                If saleLine.ExternalSequenceNumber = saleOrderLineToFind.ExternalSequenceNumber Then
                    Return saleLine
                End If

            Next

            Return Nothing

        Catch error_Renamed As Exception

            Throw error_Renamed

        End Try

    End Function

    ''' <summary>
    ''' The returned order is not saved here. Its Id is -1 unless existingSaleOrderId is given. In
    ''' that case the Id is reused, and the existing order is loaded only so the line builder can
    ''' keep that order's products.
    ''' </summary>
    Protected Function BuildSaleStandingOrderInstance(saleStandingOrder As SaleStandingOrder, dueDate As DateTime, existingSaleOrderId As Nullable(Of Int32), userName As String) As SaleOrder

        Dim DBManagerCustomers As New DBManagerCustomers(ConnString)
        Dim DBManagerCarriers As New DBManagerCarriers(ConnString)
        Dim DBManagerSales As New DBManagerSales(ConnString)
        Dim ExistingSaleOrder As SaleOrder
        Dim saleOrder As New SaleOrder
        saleOrder.Id = -1
        If existingSaleOrderId.HasValue Then

            saleOrder.Id = existingSaleOrderId.Value
            ' When no id is given, ExistingSaleOrder stays Nothing, which tells the line builder
            ' to load products from the template instead.
            ExistingSaleOrder = DBManagerSales.GetSaleOrder(existingSaleOrderId.Value, "")
        End If
        saleOrder.Customer = DBManagerCustomers.GetThinCustomer(saleStandingOrder.CustomerId)
        saleOrder.FinalCustomerId = saleStandingOrder.FinalCustomerId
        saleOrder.Invoice = New Nullable(Of Int32)(-1)
        saleOrder.InvoiceId = -1
        saleOrder.CreatedBy = userName
        saleOrder.Released = True
        saleOrder.PONumber = saleStandingOrder.OrderNumber
        saleOrder.SalesProgram = SalesProgram.StandingOrder
        ' Invoice fields are set to -1, the order is marked released, and the cutoff is fixed at
        ' midnight for every standing-order instance.
        saleOrder.CutoffTime = "00:00"
        saleOrder.Carrier = New ThinCarrier
        saleOrder.Carrier = DBManagerCarriers.GetThinCarrier(saleStandingOrder.CarrierId)
        saleOrder.DueDate = dueDate
        ' In VB, converting an enum to String gives its numeric text, so a Wednesday due date
        ' gives "3" and then 3. Sunday is 0 and Saturday is 6.
        saleOrder.StandingOrderDayOfWeek = Int32.Parse(CType(dueDate.DayOfWeek, String))
        saleOrder.SaleStandingOrderId = New Nullable(Of Int32)(saleStandingOrder.Id)
        saleOrder.Comments = saleStandingOrder.Comments
        ' The enum weekday is passed so that each line takes the box count planned for that
        ' weekday.
        saleOrder.Lines = BuildSaleStandingOrderInstanceLines(saleStandingOrder, dueDate.DayOfWeek, ExistingSaleOrder)

        Return saleOrder

    End Function

    ''' <summary>
    ''' Builds one unsaved line, with Id and OrderId -1, for each template line, in template order.
    ''' Products, UPC data and component specifications come from the template line and the loaded
    ''' product.
    ''' </summary>
    Protected Function BuildSaleStandingOrderInstanceLines(SaleStandingOrder As SaleStandingOrder, SaleStandingOrderDayOfWeek As DayOfWeek, ExistingSaleOrder As SaleOrder)
        Dim list As New List(Of SaleOrderLine)

        Dim SaleStandingOrderLine As New SaleStandingOrderLine
        Dim DBManagerProducts As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)
        For Each SaleStandingOrderLine In SaleStandingOrder.Lines

            Dim SaleLine = New SaleOrderLine
            Dim Product As New Product
            Dim ExistingItem As New SaleOrderLine
            ExistingItem = Nothing

            SaleLine.Id = -1
            SaleLine.OrderId = -1

            SaleLine.ExternalSequenceNumber = SaleStandingOrderLine.SequenceNumber

            SaleLine.Pack = SaleStandingOrderLine.Pack
            SaleLine.PackUnit = SaleStandingOrderLine.PackUnit

            ' A line on the existing order with the same sequence number means the product id
            ' already saved there wins over the template's product id, reloaded as an active
            ' product.
            If (Not ExistingSaleOrder Is Nothing) Then
                ExistingItem = (From item In ExistingSaleOrder.Lines
                                    Where item.ExternalSequenceNumber = SaleLine.ExternalSequenceNumber
                                    Select item).FirstOrDefault


            End If


            If (Not ExistingItem Is Nothing) Then

                Product = DBManagerProducts.GetProduct(ExistingItem.Product.Id, ProductLifeCycle.Active, True)
            Else
                Dim productsIds = New List(Of Integer)
                productsIds.Add(SaleStandingOrderLine.Product.Id)
                ' Only the first returned instance is used, and the lookup always runs under the
                ' fixed user name shown.
                Product = (From item In DBManagerProducts.GetProductInstances(productsIds, "System Administrator")
                            Select item).FirstOrDefault()
            End If

            SaleLine.Product = Product

            SaleLine.ProductCategory = Product.ProductCategory
            ' The loaded product's ParentId is recorded as the line's original recipe.
            SaleLine.OriginalRecipeId = Product.ParentId

            ' The name comes from the template's product, not from the loaded product, so the two
            ' can differ when an existing line supplied the product.
            SaleLine.ProductName = SaleStandingOrderLine.Product.Name
            SaleLine.BoxCode = SaleStandingOrderLine.BoxCode
            SaleLine.Price = SaleStandingOrderLine.Price
            SaleLine.CostUnit = SaleStandingOrderLine.CostUnit
            If SaleStandingOrderLine.CostUnit = 0 Then
                SaleLine.UnitOfMeasure = "BU"
            Else
                SaleLine.UnitOfMeasure = "SM"
            End If

            ' Each template line must have a Days entry for the due date's weekday. FirstOrDefault
            ' returns Nothing otherwise, and reading Boxes on the next line then fails.
            Dim _saleStandingOrderLineDay = (From standingOrderDay In SaleStandingOrderLine.Days
                                                Where standingOrderDay.DayOfWeek = SaleStandingOrderDayOfWeek
                                                Select standingOrderDay).FirstOrDefault
            SaleLine.Boxes = _saleStandingOrderLineDay.Boxes

            ' This slot-based SKU is provisional: any component that matches a recipe component
            ' below overwrites it with its own slot number, and the last match wins.
            SaleLine.SKU = TryParse(SaleStandingOrderLine.Slot, TypeCode.String, False).ToString
            SaleLine.IntegrationCode = SaleStandingOrderLine.Product.IntegrationCode

            SaleLine.Comments = SaleStandingOrderLine.Comments

            SaleLine.UPCBox = New UPCLabel
            ' Box-level UPC data is copied only when the template line has exactly one component
            ' product. With zero or several components, UPCBox stays an empty label.
            If SaleStandingOrderLine.SaleStandingOrderLinesProducts.Count = 1 Then
                SaleLine.UPCBox.Number = SaleStandingOrderLine.SaleStandingOrderLinesProducts.Item(0).UpcNumber
                SaleLine.UPCBox.RetailPrice = SaleStandingOrderLine.SaleStandingOrderLinesProducts.Item(0).RetailPrice
                SaleLine.UPCBox.PullDate = SaleStandingOrderLine.SaleStandingOrderLinesProducts.Item(0).PullDate
                SaleLine.UPCBox.Name = SaleStandingOrderLine.SaleStandingOrderLinesProducts.Item(0).UpcName
                SaleLine.UPCBox.AlternativeUPCName = SaleStandingOrderLine.SaleStandingOrderLinesProducts.Item(0).AlternativeUPCName
            End If


            SaleLine.UPCProducts = New List(Of ProductSpecification)
            Dim recipeComponentToSave As ThinProduct
            ' Each template component is matched to a recipe component of the loaded product by
            ' integration code. A component with no match adds no specification and leaves the SKU
            ' unchanged.
            For Each componentSale As SaleStandingOrderLineProduct In SaleStandingOrderLine.SaleStandingOrderLinesProducts

                recipeComponentToSave = (From recipeComponent In Product.RecipeComponents
                                        Where recipeComponent.Recipe.Product.IntegrationCode = componentSale.ProductIntegrationCode
                                        Select recipeComponent.Recipe).FirstOrDefault


                If (Not recipeComponentToSave Is Nothing) Then

                    Dim productLine = New ProductSpecification
                    productLine.Product = recipeComponentToSave
                    productLine.SequenceNumber = componentSale.SequenceNumber
                    productLine.UPCLabel.Name = componentSale.UpcName
                    productLine.UPCLabel.AlternativeUPCName = componentSale.AlternativeUPCName
                    productLine.UPCLabel.Number = componentSale.UpcNumber
                    productLine.UPCLabel.RetailPrice = componentSale.RetailPrice
                    productLine.UPCLabel.PullDate = componentSale.PullDate
                    SaleLine.SKU = componentSale.SlotNumber

                    SaleLine.UPCProducts.Add(productLine)

                End If

            Next

            list.Add(SaleLine)


        Next

        Return list


    End Function

    ''' <summary>
    ''' Returns the first order line whose PO number, program, customer and ExternalSequenceNumber
    ''' match within a due-date window. It returns Nothing when no row matches.
    ''' </summary>
    Public Function GetSaleOrderLine(DueDate As Date, Customer As ThinCustomer, Program As SalesProgram, PONumber As String, Item As Integer) As ThinSaleOrderLine

        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand

        Dim SqlReader As SqlDataReader
        Dim saleOrderLine As ThinSaleOrderLine
        Dim postfix As String = " (1 = 1) "
        ' A "P" PO on a global order searches three calendar years, so a due date in year Y
        ' matches Y-1 through Y+1. StartsWith is case-sensitive here.
        If PONumber.StartsWith("P") And Program = SalesProgram.GlobalOrder Then
            postfix = " (YEAR(DueDate) >= " & (DueDate.Year - 1).ToString & " AND YEAR(DueDate) <= " & (DueDate.Year + 1).ToString & ") "

        ElseIf (PONumber.StartsWith("S") And Program = SalesProgram.GlobalOrder) Or Program = SalesProgram.StandingOrder Or PONumber.StartsWith("D") Then

            Dim FirstDate As Date
            Dim LastDate As Date
            JalriNo.Common.DataAccess.DBManagerCommon.GetFirstAndLastDayOfWeek(DueDate, FirstDate, LastDate, -1)

            ' Widens the week to cover the first day from 00:00:00 through the last day at
            ' 23:59:59, so times of day on the boundary days still match.
            FirstDate = New Date(FirstDate.Year, FirstDate.Month, FirstDate.Day, 0, 0, 0)
            LastDate = New Date(LastDate.Year, LastDate.Month, LastDate.Day, 23, 59, 59)
            postfix = "(DueDate >=" + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(FirstDate) + " AND " + "DueDate <= " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(LastDate) + " ) "

        End If

        command.Connection = connection
        ' Only the PO number is passed as a parameter. Program, customer id, item and the date
        ' bounds are built into the text, from numbers or from FormatSQLString.
        command.CommandText = "SELECT tblOrderLines.*  FROM tblOrders INNER JOIN tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId  WHERE PONumber = @PONumber AND  SalesProgram = " & CInt(Program).ToString & " AND " & postfix & " AND  CustomerId = " & Customer.Id.ToString & " AND tblOrderLines.ExternalSequenceNumber = " & Item.ToString
        command.Parameters.AddWithValue("@PONumber", PONumber)
        connection.Open()
        Try
            SqlReader = command.ExecuteReader
            ' Only the first row is read, and the query has no ORDER BY, so which line is returned
            ' among several matches is not fixed.
            If SqlReader.Read Then
                saleOrderLine = LoadThinSaleOrderLine(SqlReader)
            Else
                saleOrderLine = Nothing
            End If

        Catch ex As Exception
            'Forced to nulll
            saleOrderLine = Nothing

            Throw ex
        Finally
            ' The reader is closed only if it was opened and is still open. The connection and
            ' command are released on every path, including when an exception is thrown.
            If (Not SqlReader Is Nothing) Then
                If (Not SqlReader.IsClosed) Then
                    SqlReader.Close()
                    SqlReader.Dispose()
                End If
            End If
            connection.Close()
            connection.Dispose()
            command.Dispose()
        End Try

        Return saleOrderLine
    End Function

    ''' <summary>
    ''' Sends the sub-line rows as a single table parameter to the stored procedure and joins each
    ''' returned TrackingNumber, trimmed, with commas. For example, rows "A1 " and "B2" give
    ''' "A1,B2", and no rows give an empty string.
    ''' </summary>
    Public Function SetOrderSubLinesTrackingNumber(dtOrderSubLines As DataTable) As String

        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand
        Dim commited As Boolean = False
        Dim Result As String = ""

        Dim oDataAdapter As New SqlDataAdapter
        Dim dt As New DataTable
        connection.Open()
        command.Connection = connection
        Try
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "SetOrderSubLinesTrackingNumber"
            command.Parameters.AddWithValue("@OrderSubLines", dtOrderSubLines)

            oDataAdapter.SelectCommand = command
            oDataAdapter.Fill(dt)

            For Each Row As DataRow In dt.Rows
                Result &= Row("TrackingNumber").ToString().Trim() & ","
            Next

            If Result.Trim <> "" Then
                ' Drops the trailing comma. A single blank tracking number leaves only ",", which
                ' this trims to an empty string.
                Result = Left(Result, Result.Length - 1)
            End If

            commited = True

        Catch ex As Exception
            commited = False
            Throw ex
        Finally
            connection.Close()
            command.Dispose()
        End Try

        Return Result
    End Function

    Public Function ExistPONumberSubLine(PONumber As String) As Boolean
        Dim ExistPONumber As Boolean = False
        ' Casting both sides to VARBINARY compares bytes, so the match is case- and
        ' space-sensitive regardless of column collation. The input is trimmed and its single
        ' quotes are doubled before being embedded in the text.
        Dim Query As String = "SELECT ISNULL(COUNT(OrderSubLineId),0) AS CountSubLines FROM tblOrderSubLines WHERE CAST(PONumber AS VARBINARY(1000)) = CAST('" & PONumber.ToString().Trim().Replace("'", "''") & "' AS VARBINARY(1000)) "
        Dim dt As DataTable = MyBase.GetDataTable(Query)
        ' COUNT always yields exactly one row, even for no matches, so row 0 is present.
        If CInt(dt.Rows(0)("CountSubLines").ToString()) > 0 Then
            ExistPONumber = True
        End If
        Return ExistPONumber
    End Function

    ''' <summary>
    ''' Returns the total boxes across sub-lines whose PO number matches byte for byte. Unlike
    ''' ExistPONumberSubLine, the input is not trimmed, so surrounding spaces change the result.
    ''' </summary>
    Public Function GetSubLineBoxesByPONumber(PONumber As String) As Integer?

        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand
        connection.Open()
        command.Connection = connection

        Dim Boxes As New Nullable(Of Integer)

        Try
            command.Parameters.Clear()
            command.CommandText = "SELECT SUM(Boxes) AS Boxes FROM tblOrderSubLines WHERE CAST(PONumber AS VARBINARY(1000)) = CAST(@PONumber AS VARBINARY(1000))"
            command.Parameters.Add("@PONumber", SqlDbType.VarChar, 1000).Value = PONumber.ToString()
            Dim scalarValue As Object = command.ExecuteScalar()
            ' SUM yields NULL when no sub-line matches, so Nothing means no matching rows rather
            ' than zero boxes.
            If scalarValue Is Nothing OrElse IsDBNull(scalarValue) Then
                Boxes = Nothing
            Else
                Boxes = DirectCast(scalarValue, Integer?)
            End If
        Catch ex As Exception

            Throw ex
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try

        Return Boxes
    End Function

End Class
