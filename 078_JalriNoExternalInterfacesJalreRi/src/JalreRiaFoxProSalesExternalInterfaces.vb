' Imports prebook and standing sales orders from a FoxPro free table and saves them as sale
' orders, reporting progress and errors through ExecutionEvent rather than through return values.
' The public ImportPrebookOrders reads the distinct sopo/comercia pairs and all line rows, checks
' each sopo prefix against SalesProgram, builds one SaleOrder per pair with its lines, and then
' saves the list. Saving merges each order into any stored order with the same PO number, program,
' due date and customer, matching lines by ExternalSequenceNumber. Standing orders are also
' written again for the following weeks. SalesProgram must be set, and listeners attached, before
' importing.
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.DataAccess
Imports JalriNo.Tools.Communication
Imports JalriNo.Tools.Data
Imports System.IO
Imports System.Text

Public Class JalreRiaFoxProSalesExternalInterfaces
    Inherits Common
    Implements ExternalInterfaces.JalreRia.IJalreRiaSalesExternalInterface

#Region "   Data Members    "

    ''' <summary>
    ''' Name of the .dbf file. It is appended directly to _Path when the file is opened, and with a
    ''' lowercase ".dbf" removed it is used as the table name in the SELECT statements.
    ''' </summary>
    Protected _FileName As String
    ''' <summary>
    ''' Folder that holds the prebook file and RECETACO.DBF. No separator is inserted before a file
    ''' name, so the path must end with one.
    ''' </summary>
    Protected _Path As String
    ''' <summary>
    ''' Decides which sopo prefixes ValidateSopo rejects and whether ImportPrebookOrder reads the
    ''' dates from the file or derives them from the day of the week.
    ''' </summary>
    Protected _SalesProgram As SalesProgram = Nothing
    ''' <summary>
    ''' Used only to construct the products external interface in ImportPrebookOrderLines.
    ''' </summary>
    Protected _TorneniaFilePath As String
    ''' <summary>
    ''' Number of extra weekly copies SaveSaleOrder writes for each standing order. With 3, a
    ''' standing order due on the 5th is also saved for the 12th, 19th and 26th.
    ''' </summary>
    Protected _StandingOrdersReplicationWeeksInAdvance As Integer = 3
    ''' <summary>
    ''' When not empty, both FoxPro queries keep only rows whose dimemp equals this code after
    ''' trimming. This keeps the order headers and the line rows drawn from the same subset.
    ''' </summary>
    Protected _CompanyCode As String

#End Region

#Region "   Properties"

    Public Property SalesProgram() As SalesProgram
        Get
            Return Me._SalesProgram
        End Get
        Set(ByVal value As SalesProgram)
            Me._SalesProgram = value
        End Set
    End Property

#End Region

#Region "   Constructor "

    ''' <summary>
    ''' The base class receives the user name and connection string, and the other methods read them
    ''' back as _UserFullName and _JalriNoConnString. SalesProgram is not a constructor argument and
    ''' has to be assigned separately.
    ''' </summary>
    Public Sub New(ByVal UserFullName As String, ByVal FileName As String, ByVal Path As String, ByVal TorneniaFilePath As String, ByVal JalriNoConnString As String, ByVal CompanyCode As String)

        MyBase.New(UserFullName, JalriNoConnString)

        Me._FileName = FileName
        Me._Path = Path
        Me._TorneniaFilePath = TorneniaFilePath
        Me._CompanyCode = CompanyCode

    End Sub

#End Region

#Region "   Methods "

#Region "       Import Methods"

    ''' <summary>
    ''' Imports Prebook Orders
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ImportPrebookOrders() Implements IJalreRiaSalesExternalInterface.ImportPrebookOrders

        ' The two strings are joined without a separator, so _Path must already end with one.
        Dim file As FileInfo = New FileInfo(_Path & _FileName)

        If Not file.Exists Then

            RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Error, "FoxPro File", "The FoxPro file does not exist."))

        Else

            ' Both tables are read outside the Try blocks, so a failure while reading the FoxPro
            ' file goes back to the caller as an exception and is not raised as an event.
            Dim dtJalreRiaPrebooks As DataTable = Me.GetJalreRiaPrebooks
            Dim dtJalreRiaPrebookLines As DataTable = Me.GetJalreRiaPrebookLines

            ' ValidateSopo signals a mismatch by throwing, and this Catch turns the exception
            ' message into an Error event before stopping.
            Try

                ' Validate Prebooks
                If Not Me.ValidateSopo(Me._SalesProgram, dtJalreRiaPrebooks) Then

                    RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Error, "FoxPro File", "This Foxpro file does correspond with the expected sales program " & SalesProgram.ToString & "."))
                    Exit Sub

                End If

            Catch ex As Exception

                RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Error, "FoxPro File", ex.Message))
                Exit Sub

            End Try

            ' An exception from building or saving the orders is reported as one Error event.
            ' Orders that were already saved stay saved.
            Try

                ' Import Prebook
                RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Success, "Application", "Import Process Started"))

                ' The returned list can contain Nothing entries for pairs whose customer could not
                ' be resolved. SaveSaleOrders skips those entries.
                Dim saleOrders As System.Collections.Generic.List(Of JalriNo.BusinessEntities.SaleOrder) = Me.ImportPrebookOrders(Me._SalesProgram, dtJalreRiaPrebooks, dtJalreRiaPrebookLines)

                ' Save Prebooks
                SaveSaleOrders(saleOrders)

                RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Success, "Application", "Import Process Finished"))

            Catch ex As Exception

                RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Error, "Application", ex.Message))
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Imports a list of prebook orders
    ''' </summary>
    ''' <param name="Program"></param>
    ''' <param name="dtJalreRiaPrebooks"></param>
    ''' <param name="dtJalreRiaPrebookLines"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function ImportPrebookOrders(ByVal Program As JalriNo.Enums.SalesProgram, ByVal dtJalreRiaPrebooks As DataTable, ByVal dtJalreRiaPrebookLines As DataTable) As Generic.List(Of BusinessEntities.SaleOrder)

        ' Produces one entry for each distinct sopo/comercia row, in the order of the table,
        ' whether or not the import of that row succeeded.
        Dim saleOrders As New List(Of BusinessEntities.SaleOrder)

        For Each dr As DataRow In dtJalreRiaPrebooks.Rows

            ' Import Order
            Dim saleOrder As SaleOrder = Me.ImportPrebookOrder(Program, dr("sopo").ToString.Trim, dr("comercia").ToString.Trim, dtJalreRiaPrebookLines)

            ' Add to Sales Orders
            saleOrders.Add(saleOrder)

        Next

        Return saleOrders

    End Function

    ''' <summary>
    ''' Imports a prebook
    ''' </summary>
    ''' <param name="sopo"></param>
    ''' <param name="comercia"></param>
    ''' <param name="dtJalreRiaPrebookLines"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function ImportPrebookOrder(ByVal Program As JalriNo.Enums.SalesProgram, ByVal sopo As String, ByVal comercia As String, ByVal dtJalreRiaPrebookLines As DataTable) As SaleOrder

        ' Builds the header of one order from the first line row that matches the sopo/comercia
        ' pair and attaches its lines. It returns Nothing, after raising an event, when the
        ' bill-to customer or the final customer cannot be resolved.
        Dim dbManagerCustomers As New DBManagerCustomers(Me._JalriNoConnString)
        Dim dbManagerSettings As New DBManagerSettings(Me._JalriNoConnString)

        Dim drMaster As DataRow
        Dim dcMasterCollection() As DataRow
        Dim dueDate As Date

        Dim saleOrder As New SaleOrder
        Dim dtJalreRiaPrebookMainLines As DataTable = dtJalreRiaPrebookLines
        Dim daysBeforeFulfillementDate As Integer

        ' Single quotes are doubled so that sopo and comercia values containing a quote can still
        ' be used in the DataTable.Select filter expression.
        dcMasterCollection = dtJalreRiaPrebookMainLines.Select("sopo = '" & sopo.Replace("'", "''") & "' AND comercia = '" & comercia.Replace("'", "''") & "'")
        ' If no line row matches, indexing the empty array throws. The exception propagates to the
        ' Catch in the public ImportPrebookOrders and ends the whole import.
        drMaster = dcMasterCollection(0)

        ' The production setting is read again for every order. It is the number of days by which
        ' the fulfillment date comes before the due date.
        daysBeforeFulfillementDate = CType(JalriNo.Common.DataAccess.DBManagerCommon.TryParse(dbManagerSettings.GetProductionSettings("DaysBeforeFulfillmentDate"), TypeCode.Int32, False), Integer)

        ' Set Extenal and Internal Properties
        saleOrder.Id = -1
        ' Like Id, these are set to -1 for an order that has not been saved yet. SaveSaleOrders
        ' always saves an order whose Id is -1.
        saleOrder.Invoice = -1
        saleOrder.InvoiceId = -1
        saleOrder.CreatedBy = Me._UserFullName

        ' Set the customer code (Bill To)
        saleOrder.Customer = dbManagerCustomers.GetThinCustomer(comercia)

        saleOrder.Released = True

        ' Without a customer linked to comercia the order cannot be built. ImportPrebookOrderLines
        ' depends on this check, because it reads the Id of the same lookup without testing it for
        ' Nothing.
        If saleOrder.Customer Is Nothing Then
            RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Error, "Customer", "There's not a JalriNo Linked Customer [comercia: '" & comercia & "']"))
            Return Nothing
        End If


        ' The purchase order number of Jalreria External system is the PO Number
        saleOrder.PONumber = sopo
        saleOrder.SalesProgram = Program
        saleOrder.CutoffTime = "00:00"


        ' Set the final customer code (Sold To)

        If Not drMaster.Item("cliente") Is DBNull.Value Then

            Dim _thinCustomer As ThinCustomer = dbManagerCustomers.GetThinCustomer(drMaster.Item("cliente").ToString)

            If Not _thinCustomer Is Nothing Then

                saleOrder.FinalCustomerId = _thinCustomer.Id

            Else

                ' When cliente does not match an existing customer, a Direct customer is created
                ' whose account number and name are both the cliente value. A result of -1 is
                ' treated as a failure, and the order is dropped.
                saleOrder.FinalCustomerId = Me.SaveCustomer(drMaster.Item("cliente"))

                If saleOrder.FinalCustomerId = -1 Then

                    RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Warning, "Final Customer", "There's not a JalriNo Linked Customer [cliente: '" & drMaster.Item("cliente").ToString & "']"))
                    Return Nothing

                End If

            End If

        Else

            RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Warning, "Final Customer", "There's not a defined Final customer"))
            Return Nothing

        End If

        ' For prebook orders the dates come from the file. Every other program passed here uses
        ' the weekly calculation in the Else branch.
        If saleOrder.SalesProgram = JalriNo.Enums.SalesProgram.Prebook Then

            ' The fulfillment date is taken from the date part of the due date. For example, with
            ' a due date of the 10th and a setting of 2, the fulfillment date is the 8th.
            saleOrder.DueDate = CDate(CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(drMaster.Item("fechafin"), TypeCode.DateTime, False), Date))
            saleOrder.FulFillmentDate = saleOrder.DueDate.Date.AddDays(daysBeforeFulfillementDate * -1)
            saleOrder.DeliveryDate = CDate(CType(JalriNo.Common.DataAccess.DBManagerCommon.Cast(drMaster.Item("duedate"), TypeCode.DateTime, False), Date)) ' Uses the pull date for the final customer.

            saleOrder.StandingOrderDayOfWeek = -1

        Else

            Dim tmpChiaDay As Integer

            ' DayOfWeek counts from Sunday = 0, so both branches land on the Sunday that starts
            ' the current week, keeping the current time of day.
            If Now.DayOfWeek = DayOfWeek.Sunday Then

                dueDate = Now

            Else

                dueDate = Now.AddDays(CType(Now.DayOfWeek, Integer) * -1)

            End If

            ' The dia column is an offset from that Sunday, and the value 7 also maps to Sunday.
            ' On a Wednesday, dia 5 gives the Friday two days later, and dia 7 gives the Sunday
            ' three days earlier.
            tmpChiaDay = CInt(drMaster.Item("dia"))

            dueDate = dueDate.AddDays(IIf(tmpChiaDay <> 7, tmpChiaDay, 0))

            saleOrder.DueDate = dueDate
            ' Unlike the prebook branch, this subtracts from the full date-time, so the
            ' fulfillment date keeps the time of day taken from Now.
            saleOrder.FulFillmentDate = dueDate.AddDays(daysBeforeFulfillementDate * -1)
            saleOrder.DeliveryDate = dueDate
            saleOrder.StandingOrderDayOfWeek = CInt(drMaster.Item("diamia"))

        End If

        ' The value is trimmed before the cast. A DBNull in ponumero becomes an empty string
        ' through ToString.
        saleOrder.FinalCustomerPONumber = JalriNo.Common.DataAccess.DBManagerCommon.Cast(drMaster.Item("ponumero").ToString.Trim, TypeCode.String, False)

        ' Set Carrier
        saleOrder.Carrier = New BusinessEntities.ThinCarrier

        ' Set Details
        saleOrder.Lines = Me.ImportPrebookOrderLines(sopo, comercia, dtJalreRiaPrebookLines)

        Return saleOrder

    End Function

    ''' <summary>
    ''' Imports Prebook Order Lines
    ''' </summary>
    ''' <param name="sopo"></param>
    ''' <param name="comercia"></param>
    ''' <param name="dtJalreRiaPrebookLines"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function ImportPrebookOrderLines(ByVal sopo As String, ByVal comercia As String, ByVal dtJalreRiaPrebookLines As DataTable) As Generic.List(Of BusinessEntities.SaleOrderLine)

        ' Builds the lines of one order from the detail rows of its sopo/comercia pair, in
        ' ascending item order. A row is skipped when no product is returned for it or when the
        ' flower's default pack unit cannot be found.
        Dim dbManagerCustomers As New DBManagerCustomers(Me._JalriNoConnString)

        Dim dmCustomers As New Datasets.DataManagerCustomers(Me._JalriNoConnString)
        Dim drDetailCollection As DataRow()
        Dim saleOrderLine As BusinessEntities.SaleOrderLine
        Dim dtPackUnits As DataTable
        Dim customerId As Integer

        Dim tipcaja As String

        ' One products interface is created for each order. Its events are relayed through
        ' GetProduct_Event, so listeners of this class also receive its messages.
        Dim JalreRiaProductsEI As New ExternalInterfaces.JalreRia.JalreRiaProductsExternalInterface(Me._UserFullName, Me._JalriNoConnString, Me._Path, Me._TorneniaFilePath)
        Dim saleOrderLines As New Generic.List(Of BusinessEntities.SaleOrderLine)

        ' The same filter as ImportPrebookOrder is used, plus sorting by item, so the lines follow
        ' the file's item sequence.
        drDetailCollection = dtJalreRiaPrebookLines.Select("sopo = '" & sopo.Replace("'", "''") & "' AND comercia = '" & comercia.Replace("'", "''") & "'", "item ASC")

        ' ImportPrebookOrder only calls this method after GetThinCustomer(comercia) has returned a
        ' customer, so the Id is available here.
        customerId = dbManagerCustomers.GetThinCustomer(comercia).Id

        AddHandler JalreRiaProductsEI.ExecutionEvent, AddressOf Me.GetProduct_Event

        For Each drDetail As DataRow In drDetailCollection

            Dim product As Products.BusinessEntities.ThinProduct
            Dim ponumero As String

            ' The dash is added only when ccod is not empty. For example, codcaja "A1" with ccod
            ' "07" gives "A1-07", and with an empty ccod it gives "A1". The parts are not trimmed.
            ponumero = drDetail.Item("codcaja").ToString & IIf(drDetail.Item("ccod").ToString <> "", "-" & drDetail.Item("ccod").ToString, "")

            Try

                product = JalreRiaProductsEI.GetProduct(drDetail.Item("codcaja").ToString, _
                                                            drDetail.Item("ccod").ToString, _
                                                            ponumero, _
                                                            drDetail.Item("sleeve").ToString, _
                                                            drDetail.Item("food").ToString, _
                                                            drDetail.Item("miscellane").ToString, _
                                                            drDetail.Item("tiplabel").ToString, _
                                                            Nothing)

            Catch ex As Exception


                ' A lookup failure does not drop the line. The error is reported with the order
                ' and item it belongs to, and the line continues with the product returned for id
                ' 0.
                RaiseEvent ExecutionEvent(New ExecutionEventArgs(1, "Product", ex.Message & " - Product: " & drDetail.Item("codcaja").ToString.Trim & "-" & _
                                                                 drDetail.Item("ccod").ToString & " [Order: " & comercia.Trim & "-" & sopo.Trim & "-" & drDetail.Item("item").ToString))

                product = JalreRiaProductsEI.GetThinProduct(0)

            End Try

            ' A Nothing product leads to the Warning built in the Else branch, and the row is left
            ' out of the returned list.
            If Not product Is Nothing Then

                Dim tmpResult As Boolean = True

                saleOrderLine = New SaleOrderLine
                saleOrderLine.Id = -1
                saleOrderLine.OrderId = -1
                ' This sequence number is the key MergeSaleOrders uses to match an imported line
                ' with a line already stored for the order.
                saleOrderLine.ExternalSequenceNumber = JalriNo.Common.DataAccess.DBManagerCommon.Cast(drDetail.Item("item"), TypeCode.Int32, False)
                saleOrderLine.Product = product
                saleOrderLine.ProductName = ponumero

                ' Get Box Size
                tipcaja = drDetail.Item("tipcaja").ToString.Trim
                dtPackUnits = dmCustomers.GetCustomerBoxesByCustomerIdAndBoxSizeCode(customerId, tipcaja)

                ' The box code is mapped to the customer's own box code when one exists. The raw
                ' tipcaja is kept when the lookup returns no table, no rows, or the code "-1".
                If dtPackUnits Is Nothing OrElse dtPackUnits.Rows.Count = 0 OrElse dtPackUnits.Rows(0).Item("BoxCode").ToString = "-1" Then
                    saleOrderLine.BoxCode = tipcaja
                Else
                    saleOrderLine.BoxCode = dtPackUnits.Rows(0).Item("BoxCode").ToString

                End If

                ' Pack
                saleOrderLine.Pack = Integer.Parse(drDetail.Item("unitporcaj"))
                saleOrderLine.Boxes = Integer.Parse(drDetail.Item("ncajas"))

                ' Default price
                saleOrderLine.Price = 0

                ' Unlike ponumero, VendorCode always contains the dash, so an empty ccod gives
                ' values such as "A1-".
                saleOrderLine.SKU = drDetail.Item("slot").ToString.Trim
                saleOrderLine.VendorCode = drDetail.Item("codcaja").ToString.Trim & "-" & drDetail.Item("ccod").ToString.Trim

                ' A pack unit is looked up only for products with a positive Id and an empty ccod,
                ' through the flower component of codcaja. Every other case uses Piece.
                If saleOrderLine.Product.Id > 0 Then

                    If String.IsNullOrEmpty(drDetail.Item("ccod").ToString.Trim) Then

                        Dim flower As Flowers.BusinessEntities.ThinFlower = JalreRiaProductsEI.GetFlowerComponent(drDetail.Item("codcaja").ToString, 1, -1).Flower

                        If Not flower Is Nothing Then

                            Try

                                saleOrderLine.PackUnit = JalreRiaProductsEI.GetFlowerDefaultPackUnitByFlowerType(flower.Type.Id, flower.Variety.Id)

                            Catch exFlowerBunchSize As Exception
                                ' Setting tmpResult to False keeps this line out of the order
                                ' after the rest of its fields have been filled. An Error event
                                ' says which flower failed.
                                tmpResult = False
                                Dim errorMessage As String = "Invalid Flower Default PackUnit for: " & _
                                "'" & flower.CompleteName & "' (JalriNo) - Product: Bulk" & _
                                " " & drDetail.Item("codcaja").ToString.Trim


                                RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Error, "Import Order Line", errorMessage))

                            End Try

                        Else

                            saleOrderLine.PackUnit = JalriNo.Common.BusinessEntities.EnumPackUnits.Piece

                        End If


                    Else

                        saleOrderLine.PackUnit = JalriNo.Common.BusinessEntities.EnumPackUnits.Piece

                    End If

                Else

                    saleOrderLine.PackUnit = JalriNo.Common.BusinessEntities.EnumPackUnits.Piece

                End If

                ' Set UPC Data
                saleOrderLine.UPCBox = New Products.BusinessEntities.UPCLabel
                saleOrderLine.UPCBox.Number = drDetail.Item("upc").ToString.Trim
                saleOrderLine.UPCBox.RetailPrice = drDetail.Item("infor1").ToString.Trim
                saleOrderLine.UPCBox.PullDate = drDetail.Item("infor2").ToString.Trim
                saleOrderLine.UPCBox.Name = drDetail.Item("nombre").ToString.Trim

                ' For combos, every recipe component of the full product becomes a UPC product
                ' spec. Its Pack is the component quantity, and every spec shares the line's
                ' UPCBox.
                If product.IsCombo Then

                    Dim newComboProduct As Products.BusinessEntities.Product = JalreRiaProductsEI.GetProduct(product.Id)
                    saleOrderLine.UPCProducts = New Generic.List(Of Products.BusinessEntities.ProductSpecification)

                    For Each drComponent As Products.BusinessEntities.ThinRecipeComponent In newComboProduct.RecipeComponents

                        Dim thinProduct As New Products.BusinessEntities.ThinProduct
                        Dim p As New Products.BusinessEntities.ProductSpecification

                        JalriNo.Common.DataAccess.DBManagerCommon.FillFromThinObject(drComponent.Recipe, thinProduct)
                        thinProduct.Pack = drComponent.Quantity
                        p.Product = thinProduct
                        p.UPCLabel = saleOrderLine.UPCBox

                        saleOrderLine.UPCProducts.Add(p)

                    Next

                End If

                saleOrderLine.UPCText1 = drDetail.Item("infor3").ToString.Trim
                saleOrderLine.FoodCode = drDetail.Item("food").ToString.Trim

                '' Set Hardgoods
                saleOrderLine.SleeveCode = drDetail.Item("sleeve").ToString.Trim
                saleOrderLine.MiscCode = drDetail.Item("miscellane").ToString.Trim
                saleOrderLine.UPCLabelType = drDetail.Item("tiplabel").ToString.Trim

                saleOrderLine.Comments = drDetail.Item("descrip").ToString.Trim
                ' The recipe comments from RECETACO.DBF are added after the descrip text. The
                ' codes are passed untrimmed.
                saleOrderLine.Comments += Me.GetLineComments(drDetail.Item("codcaja").ToString, drDetail.Item("ccod").ToString)

                If tmpResult Then saleOrderLines.Add(saleOrderLine)

            Else

                Dim msg As String = String.Empty

                msg = "The following product could not be found: "

                msg &= " CCOD: '" & drDetail.Item("ccod").ToString & "'"
                msg &= " codcaja: '" & drDetail.Item("codcaja").ToString & "'"
                msg &= " nombre: '" & drDetail.Item("nombre").ToString & "'"

                msg &= " / Hardgoods: "

                msg &= " sleeve: '" & drDetail.Item("sleeve").ToString & "'"
                msg &= " food: '" & drDetail.Item("food").ToString & "'"
                msg &= " miscellane: '" & drDetail.Item("miscellane").ToString & "'"
                msg &= " tiplabel: '" & drDetail.Item("tiplabel").ToString & "'."


                RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Warning, "Product", msg))

            End If

        Next

        ' The list can be empty. SaveSaleOrders ignores orders that have no lines.
        Return saleOrderLines

    End Function

#End Region

#Region "       Persistance Methods"

    ''' <summary>
    ''' Save prebook
    ''' </summary>
    ''' <param name="ImportedPrebookOrders"></param>
    ''' <remarks></remarks>
    Public Function SaveSaleOrders(ByVal ImportedPrebookOrders As System.Collections.Generic.List(Of BusinessEntities.SaleOrder)) As System.Collections.Generic.List(Of BusinessEntities.SaleOrder)

        ' Saves the orders in place. Each successfully saved order replaces its entry in the list,
        ' and the same list is returned.
        Dim poNumber As String

        For i As Integer = 0 To ImportedPrebookOrders.Count - 1
            Dim _saleorder As SaleOrder = ImportedPrebookOrders(i)

            ' Nothing entries from failed imports and orders without lines are skipped silently.
            If _saleorder IsNot Nothing AndAlso _saleorder.Lines.Count > 0 Then

                ' Either condition lets the order through, so imported orders, which all have Id
                ' -1, are always saved. The day-of-week test can only exclude orders that already
                ' have an Id: a standing order due on Tuesday (2) is skipped when today is
                ' Thursday (4).
                If _saleorder.Id = -1 Or
                    Not (_saleorder.SalesProgram = JalriNo.Enums.SalesProgram.StandingOrder And CInt(_saleorder.DueDate.DayOfWeek) < CInt(Now.DayOfWeek)) Then

                    ' The PO number is captured before the save because _saleorder may be replaced
                    ' by Nothing, and the error messages still need it.
                    poNumber = _saleorder.PONumber.Trim

                    Try

                        _saleorder = Me.SaveSaleOrder(_saleorder)
                        ImportedPrebookOrders(i) = _saleorder

                    Catch ex As Exception

                        RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Error, "Save Sale Orders", "Error saving Sale Order: " & poNumber & " - " & ex.Message))
                        ' After an exception the entry in the list remains the unsaved imported
                        ' order.
                        Continue For

                    End Try

                    If Not _saleorder Is Nothing Then

                        RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Success, "Save Sale Orders", "Sale Order #:" & _saleorder.Id.ToString & " Saved Successfully."))

                    Else

                        ' The save returned Nothing, and that Nothing has already replaced the
                        ' entry in the list.
                        RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Error, "Save Sale Orders", "Error saving Sale Order: " & poNumber))

                    End If

                End If

            End If

        Next

        Return ImportedPrebookOrders

    End Function

    ''' <summary>
    ''' Save a prebook
    ''' </summary>
    ''' <param name="ImportedPrebookOrder"></param>
    ''' <remarks></remarks>
    Protected Function SaveSaleOrder(ByVal ImportedPrebookOrder As SaleOrder) As SaleOrder

        ' Saves one order, merged with a stored one if found, and for standing orders also the
        ' weekly copies. It returns only the result of the first save.
        Dim dbManagerSales As New DBManagerSales(Me._JalriNoConnString)
        Dim dbManagerSettings As New DBManagerSettings(Me._JalriNoConnString)

        Dim daysBeforeFulfillementDate As Integer

        ' Working on a deep clone leaves the caller's order unchanged. That unchanged order is
        ' also the source of every weekly copy below.
        Dim toSaveSaleOrder As SaleOrder = CType(ImportedPrebookOrder.DeepClone(), SaleOrder)

        ' An existing order is identified by PO number, sales program, due date and customer
        ' together. A different due date therefore creates a separate order.
        Dim retrievedSaleorder As SaleOrder = dbManagerSales.GetSaleOrder(toSaveSaleOrder.PONumber, toSaveSaleOrder.SalesProgram, toSaveSaleOrder.DueDate, toSaveSaleOrder.Customer)
        Dim savedSaleOrder As SaleOrder
        Dim standingSaleOrder As SaleOrder

        daysBeforeFulfillementDate = CType(JalriNo.Common.DataAccess.DBManagerCommon.TryParse(dbManagerSettings.GetProductionSettings("DaysBeforeFulfillmentDate"), TypeCode.Int32, False), Integer)

        If Not retrievedSaleorder Is Nothing Then

            ' The merge begins from the stored order, so its Id and the fields the merge does not
            ' overwrite are kept.
            toSaveSaleOrder = Me.MergeSaleOrders(toSaveSaleOrder, retrievedSaleorder)

        End If

        savedSaleOrder = dbManagerSales.SaveSaleOrderFixed(toSaveSaleOrder)

        ' Create Standing Orders In Advance
        If toSaveSaleOrder.SalesProgram = JalriNo.Enums.SalesProgram.StandingOrder Then

            For i As Integer = 1 To Me._StandingOrdersReplicationWeeksInAdvance

                ' Each copy starts from a fresh clone of the imported order rather than the
                ' merged one, so the date shifts do not compound and saved-only fields do not
                ' leak between weeks. Only DueDate, DeliveryDate and FulFillmentDate are moved.
                toSaveSaleOrder = CType(ImportedPrebookOrder.DeepClone(), SaleOrder)

                toSaveSaleOrder.DueDate = toSaveSaleOrder.DueDate.AddDays(7 * i)
                toSaveSaleOrder.DeliveryDate = toSaveSaleOrder.DeliveryDate.AddDays(7 * i)
                ' The fulfillment date is recomputed from the shifted due date rather than shifted
                ' itself, so it follows the current setting.
                toSaveSaleOrder.FulFillmentDate = toSaveSaleOrder.DueDate.AddDays(daysBeforeFulfillementDate * -1)

                retrievedSaleorder = dbManagerSales.GetSaleOrder(toSaveSaleOrder.PONumber, toSaveSaleOrder.SalesProgram, toSaveSaleOrder.DueDate, toSaveSaleOrder.Customer)

                If Not retrievedSaleorder Is Nothing Then

                    toSaveSaleOrder = Me.MergeSaleOrders(toSaveSaleOrder, retrievedSaleorder)

                End If

                standingSaleOrder = dbManagerSales.SaveSaleOrderFixed(toSaveSaleOrder)

                ' A failed copy only raises an Error event, and the remaining weeks are still
                ' saved.
                If standingSaleOrder Is Nothing Then

                    RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Error, "Save Sale Orders", "Error saving Standing Order (In Advance): " & toSaveSaleOrder.PONumber & " - Due date: " & toSaveSaleOrder.DueDate.ToShortDateString))

                Else

                    RaiseEvent ExecutionEvent(New ExecutionEventArgs(Enums.ExecutionEventType.Success, "Save Sale Orders", "Standing Order (In Advance) #:" & standingSaleOrder.Id.ToString & " Saved Successfully. "))

                End If

            Next


        End If

        Return savedSaleOrder

    End Function

    ''' <summary>
    ''' Returns a clone of the stored order with the header fields and the lines from the import
    ''' applied to it. Stored lines with no match in the import are kept, and imported lines with no
    ''' match are appended.
    ''' </summary>
    Protected Function MergeSaleOrders(ByVal importedSaleOrder As SaleOrder, ByVal savedSaleOrder As SaleOrder) As SaleOrder

        Dim mergedSaleOrder As SaleOrder = CType(savedSaleOrder.DeepClone(), SaleOrder)

        mergedSaleOrder.FinalCustomerId = importedSaleOrder.FinalCustomerId
        mergedSaleOrder.DueDate = importedSaleOrder.DueDate
        mergedSaleOrder.DeliveryDate = importedSaleOrder.DeliveryDate
        mergedSaleOrder.FinalCustomerPONumber = importedSaleOrder.FinalCustomerPONumber
        mergedSaleOrder.StandingOrderDayOfWeek = importedSaleOrder.StandingOrderDayOfWeek

        For Each l As SaleOrderLine In importedSaleOrder.Lines

            Dim foundSaleOrderLine As SaleOrderLine = Me.FindSaleOrderLine(mergedSaleOrder.Lines, l)

            If Not foundSaleOrderLine Is Nothing Then

                ' The product and pack are replaced only when the stored product has no parent
                ' (-1) or is its own parent. For other products only the pack is updated, and for
                ' combos in that case neither is updated.
                If foundSaleOrderLine.Product.ParentId = -1 Or foundSaleOrderLine.Product.ParentId = foundSaleOrderLine.Product.Id Then

                    foundSaleOrderLine.Product = l.Product
                    foundSaleOrderLine.Pack = l.Pack

                ElseIf Not foundSaleOrderLine.Product.IsCombo Then

                    foundSaleOrderLine.Pack = l.Pack

                End If

                foundSaleOrderLine.SKU = l.SKU
                foundSaleOrderLine.BoxCode = l.BoxCode
                foundSaleOrderLine.Boxes = l.Boxes
                foundSaleOrderLine.Comments = l.Comments

                foundSaleOrderLine.UPCLabelType = l.UPCLabelType
                foundSaleOrderLine.SleeveCode = l.SleeveCode
                foundSaleOrderLine.MiscCode = l.MiscCode
                foundSaleOrderLine.UPCBox = l.UPCBox
                foundSaleOrderLine.UPCText1 = l.UPCText1
                foundSaleOrderLine.FoodCode = l.FoodCode
                foundSaleOrderLine.ProductName = l.ProductName
                foundSaleOrderLine.VendorCode = l.VendorCode
                ' The price is always reset to 0, matching the default price set during import.
                foundSaleOrderLine.Price = 0
                foundSaleOrderLine.UPCProducts = l.UPCProducts

            Else

                mergedSaleOrder.Lines.Add(l)

            End If

        Next

        Return mergedSaleOrder

    End Function

#End Region

#Region "       Methods"

    ''' <summary>
    ''' Returns the first line whose ExternalSequenceNumber equals that of the given line, or
    ''' Nothing. With duplicate numbers, later lines are never matched.
    ''' </summary>
    Protected Function FindSaleOrderLine(ByVal saleOrderLines As Generic.List(Of SaleOrderLine), ByVal saleOrderLineToFind As SaleOrderLine) As SaleOrderLine

        For Each ol As SaleOrderLine In saleOrderLines

            If ol.ExternalSequenceNumber = saleOrderLineToFind.ExternalSequenceNumber Then Return ol

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Get Prebooks
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetJalreRiaPrebooks() As DataTable

        Dim foxproTools As New JalriNo.Tools.Data.FoxproTools

        ' String.Replace is case-sensitive, so only a lowercase ".dbf" is removed from the table
        ' name. The company code is quoted by FoxProStringLiteral.
        Dim sqlMaster As String = "SELECT DISTINCT sopo, comercia FROM [" & Me._FileName.Replace(".dbf", "") & "] " & If(String.IsNullOrEmpty(Me._CompanyCode), "", "WHERE dimemp = " & FoxProStringLiteral(Me._CompanyCode.Trim))

        Return Tools.Data.FoxproTools.GetFoxproDBFreeTable(sqlMaster, Me._Path, Me._FileName)

    End Function

    ''' <summary>
    ''' Get Prebook Lines
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetJalreRiaPrebookLines() As DataTable

        Dim foxproTools As New JalriNo.Tools.Data.FoxproTools

        ' Must use the same filter as GetJalreRiaPrebooks, or ImportPrebookOrder may find no
        ' line rows for a prebook.
        Dim sql As String = "SELECT * FROM [" & Me._FileName.Replace(".dbf", "") & "] " & If(String.IsNullOrEmpty(Me._CompanyCode), "", "WHERE dimemp = " & FoxProStringLiteral(Me._CompanyCode.Trim))

        Return Tools.Data.FoxproTools.GetFoxproDBFreeTable(sql, Me._Path, Me._FileName)

    End Function

    ''' <summary>
    ''' Validates the expected sales program with the imported sales program
    ''' </summary>
    ''' <param name="ExpectedSalesProgram"></param>
    ''' <param name="dtJalreRiaPrebooks"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function ValidateSopo(ByVal ExpectedSalesProgram As JalriNo.Enums.SalesProgram, ByVal dtJalreRiaPrebooks As DataTable) As Boolean

        ' Checks the first letter of every sopo. It returns True when every row passes, and throws
        ' on the first row that fails. An empty table passes for every program.
        Dim valueString As String

        For Each dr As DataRow In dtJalreRiaPrebooks.Rows

            ' An empty sopo makes Substring throw. That exception also reaches the caller's Catch
            ' and is reported as an error.
            valueString = dr.Item("sopo").ToString.Substring(0, 1).ToUpper

            If ExpectedSalesProgram = JalriNo.Enums.SalesProgram.Prebook Then
                If valueString = "S" Then Throw New Exception("There is a standing order in a prebook file.")
            ElseIf ExpectedSalesProgram = JalriNo.Enums.SalesProgram.StandingOrder Then
                If valueString = "P" Then Throw New Exception("There is a prebook order in a standing order file.")
            ElseIf ExpectedSalesProgram = JalriNo.Enums.SalesProgram.OpenMarket Then
                ' OpenMarket fails at the first row, whatever its prefix. Letters other than S and
                ' P pass for the other programs.
                Throw New Exception("You can not import open market orders.")
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' AccountNumber receives the raw cliente value, which is converted to a string when the method
    ''' is called. The method returns whatever InsertCustomer returns, and ImportPrebookOrder treats
    ''' -1 as a failure.
    ''' </summary>
    Protected Function SaveCustomer(ByVal AccountNumber As String) As Integer

        Dim dbManagerCustomers As New DBManagerCustomers(Me._JalriNoConnString)
        Dim customer As BusinessEntities.Customer

        customer = New BusinessEntities.Customer
        customer.AccountNumber = AccountNumber
        customer.Name = AccountNumber
        customer.ShipmentMethodOfPayment = "PP"
        customer.PaymentConditionId = JalriNo.DataAccess.Datasets.DataManagerSales.PaymentConditions.NET30
        customer.Type = CustomerType.Direct

        Return dbManagerCustomers.InsertCustomer(customer)

    End Function

#End Region

#End Region
#Region "       Events Handlers             "

    ''' <summary>
    ''' Passes each event from the products interface unchanged to this class's listeners.
    ''' </summary>
    Protected Sub GetProduct_Event(ByVal ExcecutionEventArgs As ExecutionEventArgs)

        RaiseEvent ExecutionEvent(ExcecutionEventArgs)

    End Sub

    ''' <summary>
    ''' Gets Line Comments
    ''' </summary>
    ''' <param name="CodCaja"></param>
    ''' <param name="Ccod"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetLineComments(ByVal CodCaja As String, ByVal Ccod As String) As String

        ' Builds a comment that starts with " codcaja ccod:" and a CRLF, followed by one
        ' CRLF-terminated line of instructions from RECETACO.DBF per recipe component. Any
        ' exception returns an empty string instead.
        Dim dt As New DataTable
        Dim foxproTools As New JalriNo.Tools.Data.FoxproTools
        Dim comments As String

        Dim comment As New StringBuilder(" " & CodCaja & " " & Ccod & ": " & Chr(13) & Chr(10))

        Try

            ' When both codes are present, the query joins recetaco to itself: each component row
            ' is one whose florvaried equals the product's codigo + variedad and whose ccod equals
            ' the product's rccod.
            If Not String.IsNullOrEmpty(CodCaja) And Not String.IsNullOrEmpty(Ccod) Then

                comments = "SELECT DISTINCT " & _
                                " recetaco.florvaried AS florvaried_producto, recetaco.ccod AS ccod_producto, recetaco_1.florvaried AS florvaried_componente, " & _
                                " recetaco_1.ccod AS ccod_componente, RTRIM(recetaco.instruccio) AS comentarios_producto, RTRIM(recetaco_1.instruccio) AS comentarios_componente " & _
                            " FROM recetaco, recetaco recetaco_1 " & _
                            " WHERE recetaco.codigo + recetaco.variedad = recetaco_1.florvaried AND recetaco.rccod = recetaco_1.ccod AND " & _
                                " (recetaco.florvaried = " & FoxProStringLiteral(CodCaja) & ") AND (recetaco.ccod = " & FoxProStringLiteral(Ccod) & ") "

                dt = Tools.Data.FoxproTools.GetFoxproDBFreeTable(comments, Me._Path, "RECETACO.DBF")

                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

                    ' The product's own instructions are written once, from the first row, before
                    ' the component lines.
                    comment.Append(dt.Rows(0).Item("comentarios_producto").ToString.Trim & Chr(13) & Chr(10))

                    For Each dr As DataRow In dt.Rows

                        comment.Append(" " & dr.Item("florvaried_componente").ToString.Trim & " " & _
                                       dr.Item("ccod_componente").ToString.Trim & ": " & _
                                       dr.Item("comentarios_componente").ToString.Trim & Chr(13) & Chr(10))

                    Next

                Else

                    ' When the join finds nothing, the comment falls back to the direct recipe
                    ' rows for the same pair of codes.
                    comment.Append(GetFlowerComments(CodCaja, Ccod) & Chr(13) & Chr(10))

                End If

            ElseIf String.IsNullOrEmpty(Ccod) Then

                ' An empty Ccod is looked up with an empty ccod. When CodCaja is empty and Ccod is
                ' not, only the header line is returned.
                comment.Append(GetFlowerComments(CodCaja, "") & Chr(13) & Chr(10))

            End If

        Catch ex As Exception

            ' The header is discarded too, so a failed lookup adds nothing to the line comments.
            comment = New StringBuilder("")

        End Try

        Return comment.ToString

    End Function

    ''' <summary>
    ''' Gets Flower Codes
    ''' </summary>
    ''' <param name="CodCaja"></param>
    ''' <param name="CCOD"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFlowerComments(ByVal CodCaja As String, ByVal CCOD As String) As String

        ' Lists the recipe rows for one florvaried/ccod pair, each formatted as " codigo+variedad:
        ' instruccio" followed by a CRLF. It returns an empty string when there are no rows, and
        ' query errors are left to the caller.
        Dim FoxproTools As New JalriNo.Tools.Data.FoxproTools
        Dim comments As New StringBuilder("")
        Dim sql As String
        Dim dt As DataTable

        sql = " SELECT DISTINCT " & _
                " codigo AS codigo_componente, variedad AS variedad_componente, instruccio AS comentarios_componente" & _
              " FROM         recetaco " & _
              " WHERE     (florvaried = " & FoxProStringLiteral(CodCaja) & ") AND (ccod = " & FoxProStringLiteral(CCOD) & ") "

        dt = Tools.Data.FoxproTools.GetFoxproDBFreeTable(sql, Me._Path, "RECETACO.DBF")

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

            For Each dr As DataRow In dt.Rows

                comments.Append(" " & dr.Item("codigo_componente").ToString.Trim & dr.Item("variedad_componente").ToString.Trim & ": " & dr.Item("comentarios_componente").ToString.Trim & Chr(13) & Chr(10))

            Next

        End If

        Return comments.ToString

    End Function

    ''' <summary>
    ''' Builds a FoxPro string literal using a delimiter that does not occur in the value
    ''' </summary>
    Private Shared Function FoxProStringLiteral(ByVal value As String) As String

        ' Nothing is treated as an empty value, giving ''.
        If value Is Nothing Then value = String.Empty

        If Not value.Contains("'") Then Return "'" & value & "'"
        ' A value containing only single quotes is wrapped in double quotes. For example, O'Neil
        ' becomes "O'Neil".
        If Not value.Contains("""") Then Return """" & value & """"

        Throw New ArgumentException("The value contains both single and double quotes and cannot be used as a FoxPro string literal.")

    End Function

#End Region

#Region "   Events"

    ''' <summary>
    ''' Every message from this class and from the products interface goes through this event. Each
    ''' message carries a type (Error, Warning or Success), a category and the text.
    ''' </summary>
    Public Event ExecutionEvent(ByVal ExecutionEventArgs As ExecutionEventArgs)

#End Region

End Class
