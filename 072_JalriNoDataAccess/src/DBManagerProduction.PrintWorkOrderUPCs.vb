' Partial data-access methods for production work orders: recalculating a work order's dates,
' reading recipe or combo specifications, building and sending UPC label text for a work order
' line, and stamping or checking print dates on reserved inventory boxes. The three label methods
' share one pattern. They load the line's sale order to find the customer and ask UsePullDateCoded
' whether that customer's group codes pull dates. They then read box values from the line's UPC
' box and build either one label block for a plain product or one block per UPC product for a
' combo. Label text comes from DBManagerPrinting.GetUPCText and is either sent with PrintLabels or
' returned to the caller. Apart from UsePullDateCoded, which goes through the base GetScalar, the
' SQL methods open and dispose their own connection from ConnString, and every query is assembled
' by concatenating integer ids.
Imports System.Data.SqlClient
Imports System.Transactions
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Companies.BusinessEntities

Partial Public Class DBManagerProduction
    Inherits DBManagerCommon

#Region " Methods "


    ''' <summary>
    ''' Reads the work order's assigned and finished dates and, when a finish date is present,
    ''' re-applies both dates through ChangeWorkOrdersDate. Returns True whenever no exception
    ''' escapes; read failures are rethrown rather than reported as False.
    ''' </summary>
    Public Function GetProductionWorkDeleteEmployeeGrupsRecalculate(ByVal Wo As Int32) As Boolean
        Dim result As Boolean = False
        Dim cmd As New SqlCommand
        Dim conn As SqlConnection
        Dim cmd2
        Dim str As String
        Dim reader As SqlDataReader

        Dim DateFinished As New List(Of String)

        Dim FechaFinalizar As String
        Dim FechaAsignar As String

        ' cmd2 and cmd share one connection, which stays open through the ChangeWorkOrdersDate
        ' call that receives cmd2 and is closed afterwards through cmd.Connection.
        cmd2 = New SqlCommand
        conn = New SqlConnection(ConnString)
        cmd2.Connection = conn
        cmd2.CommandType = CommandType.Text
        cmd.Connection = conn
        Dim WO1 As New ProductionWorkOrder
        Dim ListWO As New List(Of ProductionWorkOrder)
        Dim Listid As New List(Of Int32)
        conn.Open()

        Try
            ' Columns are selected in the order DateAssigned, DateFinished; the code below reads
            ' index 0 as the assigned date and index 1 as the finished date, so reordering these
            ' columns swaps them.
            cmd2.CommandText = " SELECT  DateAssigned,DateFinished  FROM tblProductionWorkOrders" + _
                             " WHERE ProductionWorkOrderId = " + Wo.ToString()
            reader = cmd2.ExecuteReader

            ' Each row replaces the list, so only the last row read survives; with no row the list
            ' stays empty and Item(1) throws, which the Catch turns into a closed connection and a
            ' rethrow.
            Do While reader.Read
                DateFinished = LoadThinProductionWorkOrderLineDATE(reader)
            Loop
            FechaFinalizar = DateFinished.Item(1)
            FechaAsignar = DateFinished.Item(0)

        Catch ex As Exception
            conn.Close()
            Throw
        End Try
        reader.Close()
        If Not FechaFinalizar Is ("") Then
            ' The work order is reloaded and passed as a one-element id list, so
            ' ChangeWorkOrdersDate works on this order alone, with the dates just read.
            WO1 = GetProductionWorkOrder(Wo)
            ListWO.Add(WO1)
            Listid.Add(WO1.Id)
            ' Convert.ToDateTime parses the stored text; text that is not a date throws from here.
            ChangeWorkOrdersDate(Listid, Convert.ToDateTime(FechaAsignar), Convert.ToDateTime(FechaFinalizar), cmd2)
        End If

        result = True
        cmd.Connection.Close()
        cmd.Connection.Dispose()
        cmd.Dispose()
        Return result
    End Function


    ''' <summary>
    ''' Looks up a specification string by id in both recipes and combos and splits it into parts on
    ''' the '¦' separator.
    ''' </summary>
    Public Function GetSpecification(ByVal RecipeId As Int32) As List(Of String)

        Dim query As String = ""
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim Lista As New List(Of String)

        Try
            conn.Open()
            cmd.Connection = conn
            cmd.CommandType = CommandType.Text

            ' UNION runs the same id against recipes and combos and drops duplicate rows;
            ' ExecuteScalar then keeps only the first column of the first row, so if both tables
            ' hold a different value for the id, only one of them is returned.
            query = " Select Specifications FROM tblRecipes WHERE RecipeId = " + RecipeId.ToString()
            query += " UNION "
            query += " Select Specifications FROM tblCombos WHERE ComboId = " + RecipeId.ToString()
            cmd.CommandText = query

            Dim FullCustomerNameValue As String
            Dim CustomerNameArray() As String

            ' No row yields Nothing, and a failed query or conversion is caught, so both become an
            ' empty string rather than an error.
            Try
                FullCustomerNameValue = cmd.ExecuteScalar()
                If FullCustomerNameValue Is Nothing Then FullCustomerNameValue = ""
            Catch ex As Exception
                FullCustomerNameValue = ""
            End Try

            ' Split always returns at least one element: "A¦B" gives two entries, "A" and "B", and
            ' an empty value gives a list holding one empty string, never an empty list.
            CustomerNameArray = FullCustomerNameValue.Split("¦"c)
            Dim X As Integer

            If CustomerNameArray.Length > 0 Then
                For X = 0 To CustomerNameArray.Length - 1
                    Lista.Add(CustomerNameArray(X))
                Next
            End If


        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try

        Return Lista

    End Function


    ''' <summary>
    ''' Builds and prints the labels for one work order line, sized by the boxes it is to produce.
    ''' Returns the outcome of the last print attempt: False if the text was empty or, for a combo,
    ''' if there were no UPC products.
    ''' </summary>
    Public Function PrintProductionWorkOrderUPCs(ByVal PrinterModel As DBManagerPrinting.PrinterModelInfo, ByVal PrinterName As String, ByVal UPCType As Int32, ByVal Slot As String, ByVal ProductionWorkOrderLine As ProductionWorkOrderLine) As Boolean
        Dim UPCText As String
        Dim Result As Boolean
        Dim LabelQuantity As Int32
        Dim ProductName As String
        Dim BoxNumber As String
        Dim PullDate As String
        Dim Retailprice As String
        Dim ProductId As Int32
        Dim PalletNumber As String = ""
        Dim PullDate2 As String = ""

        Dim DBPrin As New DBManagerPrinting(Me.ConnString)
        Dim DBSa As New DBManagerSales(Me.ConnString)
        Dim SO As ThinSaleOrder

        ' The sale order is loaded only to reach its customer, whose group decides whether pull
        ' dates are split into two coded parts.
        SO = DBSa.GetThinSaleOrder(ProductionWorkOrderLine.SaleOrderLine.OrderId)
        Dim PullDateCoded = Me.UsePullDateCoded(SO.Customer.Id)
        ' The UPC box's Comments field is passed to GetUPCText in the pallet position for both
        ' plain products and combos.
        PalletNumber = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Comments.Trim()

        BoxNumber = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Number.Trim()
        PullDate = ProductionWorkOrderLine.SaleOrderLine.UPCBox.PullDate.Trim()
        Retailprice = ProductionWorkOrderLine.SaleOrderLine.UPCBox.RetailPrice.Trim()

        ProductId = ProductionWorkOrderLine.SaleOrderLine.Product.Id

        If Not ProductionWorkOrderLine.SaleOrderLine.Product.IsCombo Then


            ' One label per bunch in every box: 10 boxes to produce with 12 bunches each gives 120
            ' labels.
            LabelQuantity = ProductionWorkOrderLine.BoxesToProduce * ProductionWorkOrderLine.SaleOrderLine.Bunches
            ProductName = ProductionWorkOrderLine.SaleOrderLine.ProductName.Trim()
            ' A single "-" stands for no value and is blanked so it does not print; the combo
            ' branch below does not do this.
            If BoxNumber = "-" Then BoxNumber = ""
            If Retailprice = "-" Then Retailprice = ""
            If PullDate = "-" Then PullDate = ""

            ' Coding applies only when the customer group's flag is present, not DBNull, and equal
            ' to 1. A two-character pull date is split into one character each: "4B" becomes
            ' PullDate "4" and PullDate2 "B". Any other length clears both, so a coded customer
            ' with a longer or empty date gets no pull date.
            If (Not PullDateCoded Is Nothing AndAlso Not PullDateCoded Is DBNull.Value) Then
                If (CInt(PullDateCoded) = 1) Then
                    PullDate2 = PullDate
                    If (PullDate2.Trim().Length = 2) Then
                        PullDate = PullDate2.Substring(0, 1)
                        PullDate2 = PullDate2.Substring(1, 1)
                    Else
                        PullDate = ""
                        PullDate2 = ""
                    End If
                End If
            End If
            UPCText = DBPrin.GetUPCText(PrinterModel, UPCType, ProductName, BoxNumber, Retailprice, PullDate, Slot, PalletNumber, LabelQuantity, PullDate2, "", "", "", "")
            Result = False
            ' PrintLabels is only called for non-empty text; otherwise the result stays False.
            If UPCText <> "" Then Result = DBPrin.PrintLabels(PrinterName, UPCText)

        Else

            Dim ProductSpecification As New ThinProduct
            Dim Product As New Product
            ProductName = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Name.Trim()
            Dim idx1 As Integer = 0


            ' Each UPC product of a combo gets its own label block and print job, using that
            ' product's own label number, pull date and price instead of the box values read
            ' above.
            For Each Spec In ProductionWorkOrderLine.SaleOrderLine.UPCProducts

                'assign the  product name and quantity
                ProductName = Spec.Product.Name.ToString().Trim()
                BoxNumber = Spec.UPCLabel.Number
                PullDate = Spec.UPCLabel.PullDate
                Retailprice = Spec.UPCLabel.RetailPrice
                ' Labels per combo component are boxes to produce times that component's quantity:
                ' 10 boxes with a quantity of 3 gives 30.
                LabelQuantity = ProductionWorkOrderLine.BoxesToProduce * Spec.Product.Quantity


                ' Same coding rule as the plain-product branch, applied to each component's pull
                ' date.
                If (Not PullDateCoded Is Nothing AndAlso Not PullDateCoded Is DBNull.Value) Then

                    If (CInt(PullDateCoded) = 1) Then
                        PullDate2 = PullDate
                        If (PullDate2.Trim().Length = 2) Then
                            PullDate = PullDate2.Substring(0, 1)
                            PullDate2 = PullDate2.Substring(1, 1)
                        Else
                            PullDate = ""
                            PullDate2 = ""
                        End If
                    End If
                End If

                UPCText = DBPrin.GetUPCText(PrinterModel, UPCType, ProductName, BoxNumber, Retailprice, PullDate, Slot, PalletNumber, LabelQuantity, PullDate2, "", "", "", "")
                Result = False
                ' Result is overwritten on each pass, so only the last component's print outcome
                ' is returned.
                If UPCText <> "" Then Result = DBPrin.PrintLabels(PrinterName, UPCText)
                idx1 += 1
            Next

        End If

        Return Result

    End Function

    ''' <summary>
    ''' Builds the same label text as the printing overload but returns it instead of printing,
    ''' concatenating one block per combo component. The optional customer code, harvest code,
    ''' pull-date title and extra text reach only combo labels; plain products pass empty strings
    ''' for them.
    ''' </summary>
    Public Function PrintProductionWorkOrderUPCsString(ByVal PrinterModel As DBManagerPrinting.PrinterModelInfo, ByVal PrinterName As String, ByVal UPCType As Int32, ByVal Slot As String, ByVal ProductionWorkOrderLine As ProductionWorkOrderLine, Optional ByVal CodeCustomer As String = "", Optional ByVal Codeharvest As String = "", Optional ByVal PullDateTitle As String = "", Optional ByVal AdditionalText As String = "") As String
        Dim UPCText As String = ""
        Dim Result As Boolean
        Dim LabelQuantity As Int32
        Dim ProductName As String
        Dim BoxNumber As String
        Dim PullDate As String
        Dim Retailprice As String
        Dim ProductId As Int32
        Dim PalletNumber As String = ""
        Dim PullDate2 As String = ""
        Dim DBPrin As New DBManagerPrinting(Me.ConnString)
        Dim DBSa As New DBManagerSales(Me.ConnString)
        Dim SO As ThinSaleOrder

        SO = DBSa.GetThinSaleOrder(ProductionWorkOrderLine.SaleOrderLine.OrderId)
        Dim PullDateCoded = Me.UsePullDateCoded(SO.Customer.Id)
        PalletNumber = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Comments.Trim()
        BoxNumber = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Number.Trim()
        PullDate = ProductionWorkOrderLine.SaleOrderLine.UPCBox.PullDate.Trim()
        Retailprice = ProductionWorkOrderLine.SaleOrderLine.UPCBox.RetailPrice.Trim()
        ' Overwrites the caller's PullDateTitle with the box's own title; for combos it is
        ' overwritten again by each component's title.
        PullDateTitle = ProductionWorkOrderLine.SaleOrderLine.UPCBox.PullDateTitle.Trim()
        ProductId = ProductionWorkOrderLine.SaleOrderLine.Product.Id

        If Not ProductionWorkOrderLine.SaleOrderLine.Product.IsCombo Then


            ' Same count as the printing overload: boxes to produce times bunches per box.
            LabelQuantity = ProductionWorkOrderLine.BoxesToProduce * ProductionWorkOrderLine.SaleOrderLine.Bunches
            ProductName = ProductionWorkOrderLine.SaleOrderLine.ProductName.Trim()
            If BoxNumber = "-" Then BoxNumber = ""
            If Retailprice = "-" Then Retailprice = ""
            If PullDate = "-" Then PullDate = ""

            If (Not PullDateCoded Is Nothing AndAlso Not PullDateCoded Is DBNull.Value) Then
                If (CInt(PullDateCoded) = 1) Then
                    PullDate2 = PullDate
                    If (PullDate2.Trim().Length = 2) Then
                        PullDate = PullDate2.Substring(0, 1)
                        PullDate2 = PullDate2.Substring(1, 1)
                    Else
                        PullDate = ""
                        PullDate2 = ""
                    End If
                End If
            End If
            ' Plain products pass empty strings for the last four fields, so the optional
            ' arguments have no effect here.
            UPCText += DBPrin.GetUPCText(PrinterModel, UPCType, ProductName, BoxNumber, Retailprice, PullDate, Slot, PalletNumber, LabelQuantity, PullDate2, "", "", "", "")
            Result = False

        Else

            '' Manegement For Combos
            Dim ProductSpecification As New ThinProduct
            Dim Product As New Product

            ' A combo's name comes from the product itself; if it ends with '¦', every '¦' is
            ' removed, so "Mix¦" becomes "Mix" and "A¦B¦" becomes "AB".
            ProductName = ProductionWorkOrderLine.SaleOrderLine.Product.Name.Trim()
            If ProductName <> String.Empty AndAlso ProductName.EndsWith("¦") = True Then
                ProductName = ProductName.Replace("¦", "")
            End If

            Dim idx1 As Integer = 0

            For Each Spec In ProductionWorkOrderLine.SaleOrderLine.UPCProducts
                'assign the  product name and quantity
                If ProductName = String.Empty Then
                    ProductName = Spec.Product.Name.ToString().Trim()
                End If
                BoxNumber = Spec.UPCLabel.Number
                PullDate = Spec.UPCLabel.PullDate
                Retailprice = Spec.UPCLabel.RetailPrice
                PullDateTitle = Spec.UPCLabel.PullDateTitle

                ' Here the count uses the component's Pack, not Quantity as the printing overloads
                ' do: 10 boxes with a pack of 6 gives 60.
                LabelQuantity = ProductionWorkOrderLine.BoxesToProduce * Spec.Product.Pack 'Qty

                If (Not PullDateCoded Is Nothing AndAlso Not PullDateCoded Is DBNull.Value) Then

                    If (CInt(PullDateCoded) = 1) Then
                        PullDate2 = PullDate
                        If (PullDate2.Trim().Length = 2) Then
                            PullDate = PullDate2.Substring(0, 1)
                            PullDate2 = PullDate2.Substring(1, 1)
                        Else
                            PullDate = ""
                            PullDate2 = ""
                        End If
                    End If
                End If

                ' Blocks accumulate with +=, so the result holds every component's text in order;
                ' with no components it is an empty string.
                UPCText += DBPrin.GetUPCText(PrinterModel, UPCType, ProductName, BoxNumber, Retailprice, PullDate, Slot, PalletNumber, LabelQuantity, PullDate2, CodeCustomer, Codeharvest, PullDateTitle, AdditionalText)
                Result = False
                idx1 += 1
            Next

        End If

        Return UPCText

    End Function

    ''' <summary>
    ''' Prints labels for an explicit set of boxes given as a comma-separated id list, rather than
    ''' for every box the line will produce; otherwise it follows the first overload.
    ''' </summary>
    Public Function PrintProductionWorkOrderUPCs(ByVal PrinterModel As DBManagerPrinting.PrinterModelInfo, ByVal PrinterName As String, ByVal UPCType As Int32, ByVal Slot As String, ByVal ProductionWorkOrderLine As ProductionWorkOrderLine, ByVal BoxIds As String) As Boolean
        Dim UPCText As String
        Dim Result As Boolean
        Dim LabelQuantity As Int32
        Dim ProductName As String
        Dim BoxNumber As String
        Dim PullDate As String
        Dim Retailprice As String
        Dim ProductId As Int32
        Dim PalletNumber As String = ""
        Dim PullDate2 As String = ""

        Dim DBPrin As New DBManagerPrinting(Me.ConnString)
        Dim DBSa As New DBManagerSales(Me.ConnString)
        Dim SO As ThinSaleOrder
        Dim BoxLabels As String()
        Dim BoxLabelsQty As Integer

        BoxLabels = BoxIds.Split(","c)
        ' The count is the number of commas, one less than the number of parts: "5,8,9," splits
        ' into four parts and gives 3, matching three ids when the list ends with a comma, while
        ' "5,8,9" gives 2 and an empty string gives 0.
        BoxLabelsQty = BoxLabels.Length - 1

        SO = DBSa.GetThinSaleOrder(ProductionWorkOrderLine.SaleOrderLine.OrderId)
        Dim PullDateCoded = Me.UsePullDateCoded(SO.Customer.Id)
        PalletNumber = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Comments.Trim()
        BoxNumber = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Number.Trim()
        PullDate = ProductionWorkOrderLine.SaleOrderLine.UPCBox.PullDate.Trim()
        Retailprice = ProductionWorkOrderLine.SaleOrderLine.UPCBox.RetailPrice.Trim()
        ProductId = ProductionWorkOrderLine.SaleOrderLine.Product.Id

        If Not ProductionWorkOrderLine.SaleOrderLine.Product.IsCombo Then


            ' Labels are the selected boxes times bunches per box: 3 boxes of 12 bunches gives 36.
            LabelQuantity = BoxLabelsQty * ProductionWorkOrderLine.SaleOrderLine.Bunches
            ' This overload names plain products from Product.Name, while the first overload uses
            ' the sale order line's ProductName.
            ProductName = ProductionWorkOrderLine.SaleOrderLine.Product.Name.Trim()
            If BoxNumber = "-" Then BoxNumber = ""
            If Retailprice = "-" Then Retailprice = ""
            If PullDate = "-" Then PullDate = ""

            If (Not PullDateCoded Is Nothing AndAlso Not PullDateCoded Is DBNull.Value) Then
                If (CInt(PullDateCoded) = 1) Then
                    PullDate2 = PullDate
                    If (PullDate2.Trim().Length = 2) Then
                        PullDate = PullDate2.Substring(0, 1)
                        PullDate2 = PullDate2.Substring(1, 1)
                    Else
                        PullDate = ""
                        PullDate2 = ""
                    End If
                End If
            End If
            UPCText = DBPrin.GetUPCText(PrinterModel, UPCType, ProductName, BoxNumber, Retailprice, PullDate, Slot, PalletNumber, LabelQuantity, PullDate2, "", "", "", "")
            Result = False
            If UPCText <> "" Then Result = DBPrin.PrintLabels(PrinterName, UPCText)

        Else

            Dim ProductSpecification As New ThinProduct
            Dim Product As New Product
            ProductName = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Name.Trim()
            Dim idx1 As Integer = 0


            For Each Spec In ProductionWorkOrderLine.SaleOrderLine.UPCProducts
                ProductName = Spec.Product.Name.ToString().Trim()

                'assign the  product name and quantity
                BoxNumber = Spec.UPCLabel.Number
                PullDate = Spec.UPCLabel.PullDate
                Retailprice = Spec.UPCLabel.RetailPrice
                ' Component labels are the selected boxes times the component quantity.
                LabelQuantity = BoxLabelsQty * Spec.Product.Quantity

                If (Not PullDateCoded Is Nothing AndAlso Not PullDateCoded Is DBNull.Value) Then

                    If (CInt(PullDateCoded) = 1) Then
                        PullDate2 = PullDate
                        If (PullDate2.Trim().Length = 2) Then
                            PullDate = PullDate2.Substring(0, 1)
                            PullDate2 = PullDate2.Substring(1, 1)
                        Else
                            PullDate = ""
                            PullDate2 = ""
                        End If
                    End If
                End If

                UPCText = DBPrin.GetUPCText(PrinterModel, UPCType, ProductName, BoxNumber, Retailprice, PullDate, Slot, PalletNumber, LabelQuantity, PullDate2, "", "", "", "")
                Result = False
                ' As in the first overload, only the last component's print result is kept.
                If UPCText <> "" Then Result = DBPrin.PrintLabels(PrinterName, UPCText)
                idx1 += 1
            Next

        End If

        Return Result

    End Function

    ''' <summary>
    ''' Returns the customer group's PullDateCoded value as an untyped object, found through the
    ''' customer's CustomerGroupId. Callers treat Nothing or DBNull as not coded and otherwise apply
    ''' CInt and compare with 1.
    ''' </summary>
    Public Function UsePullDateCoded(ByVal CustomerId As Integer)
        Dim query As String
        Dim result As Object



        query = "  Select PullDateCoded FROM tblCustomerGroups  WHERE GroupId = (Select CustomerGroupId FROM tblCustomers WHERE CustomerId = " + CustomerId.ToString() + ")"

        result = MyBase.GetScalar(query)

        Return result
    End Function

    ''' <summary>
    ''' Stamps the current server time as the print date on reservation rows for one work order
    ''' line, programming and BOM line that have not been printed yet.
    ''' </summary>
    Public Function SetProductionWorkOrderLineInventoryBoxesDatePrinted(ByVal workOrderLineId As Int32, ByVal programmingId As Int32, ByVal bomLineId As Int32) As Boolean

        Dim Conn As SqlConnection
        Dim Cmd As New SqlCommand
        Conn = New SqlConnection(Me.ConnString)
        Cmd = New SqlCommand
        Conn.Open()
        Cmd.Connection = Conn
        Cmd.CommandType = CommandType.Text

        Try

            ' The DatePrinted Is NULL filter leaves rows that were already stamped untouched, so
            ' calling again preserves the first print time.
            Cmd.CommandText = " UPDATE tblFinalProductInventoryBoxesReserving " + _
                              " Set DatePrinted = GETDATE() " + _
                              " WHERE WorkOrderLineId = " + workOrderLineId.ToString() + _
                              " And DatePrinted Is NULL " + _
                              " And ProgrammingId = " + programmingId.ToString() + _
                              " And BomLineId = " + bomLineId.ToString()
            Cmd.ExecuteNonQuery()
            ' True even when no row matched; any failure during the update returns False, but a
            ' failure to open the connection happens before the Try and propagates.
            Return True

        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            Conn.Dispose()
            Cmd.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Stamps every unprinted reservation row of the work order line, regardless of programming or
    ''' BOM line; already-stamped rows keep their date.
    ''' </summary>
    Public Function SetProductionWorkOrderLineInventoryBoxesDatePrinted(ByVal ProductionWorkOrderLineId As Int32) As Boolean

        Dim Conn As SqlConnection
        Dim Cmd As New SqlCommand
        Conn = New SqlConnection(Me.ConnString)
        Cmd = New SqlCommand
        Conn.Open()
        Cmd.Connection = Conn
        Cmd.CommandType = CommandType.Text

        Try

            Cmd.CommandText = " UPDATE tblFinalProductInventoryBoxesReserving " + _
                              " Set DatePrinted = GETDATE() " + _
                              " WHERE WorkOrderLineId = " + ProductionWorkOrderLineId.ToString() + _
                              " And DatePrinted Is NULL "
            Cmd.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            Conn.Dispose()
            Cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counts the line's reservation rows that still have no print date and returns True when at
    ''' least one exists: with three rows of which one is unstamped, the result is True. All
    ''' stamped, no rows, or an error give False.
    ''' </summary>
    Public Function IsProductionWorkOrderLineInventoryBoxesDatePrinted(ByVal ProductionWorkOrderLineId As Int32) As Boolean

        Dim Conn As SqlConnection
        Dim Cmd As New SqlCommand
        Dim Total As Integer
        Conn = New SqlConnection(Me.ConnString)
        Cmd = New SqlCommand
        Conn.Open()
        Cmd.Connection = Conn
        Cmd.CommandType = CommandType.Text

        Try

            Cmd.CommandText = " Select COUNT(WorkOrderLineId) FROM tblFinalProductInventoryBoxesReserving " + _
                              " WHERE WorkOrderLineId = " + ProductionWorkOrderLineId.ToString() + _
                              " And DatePrinted Is NULL "
            ' COUNT without grouping always returns one row, so ExecuteScalar yields a number
            ' here.
            Total = Integer.Parse(Cmd.ExecuteScalar())
            If (Total > 0) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            Conn.Dispose()
            Cmd.Dispose()
        End Try

    End Function

#End Region


End Class
