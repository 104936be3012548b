' Imports pending prebook or standing orders from a SQL table into the sales system.
' ImportPrebookOrders first reads the distinct order keys and then all unprocessed line rows from
' the table that SalesProgram selects. It checks the order numbers, builds one SaleOrder per key
' with its lines, and saves each order. Header fields come from the first line row of each order,
' and line rows are tied to orders by their sopo and comercia values. Saving looks for an existing
' order with the same PO number, program, due date and customer and merges into it by external
' sequence number. Otherwise the new order is saved as it is.
Imports JalriNo.BusinessEntities
Imports JalriNo.Exceptions
Imports JalriNo.DataAccess
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities.Accounting

Public Class JalreRiaSQLSalesExternalInterfaces
    Inherits Common
    Implements IJalreRiaSalesExternalInterface



#Region "Attributes"
    ''' <summary>
    ''' Used only by GetDataTable to read the source table; customer, product and sales lookups go
    ''' through the base class's JalriNo connection string instead.
    ''' </summary>
    Protected _JalreRiaConnectionString As String
    Protected _PrebookOrdersTableName As String
    Protected _StandingOrdersTableName As String
    ''' <summary>
    ''' Defaults to Prebook, so standing orders are imported only after the property is set before
    ''' ImportPrebookOrders is called.
    ''' </summary>
    Protected _SalesProgram As SalesProgram = SalesProgram.Prebook
    ''' <summary>
    ''' Not read here except to pass on to the products interface built in ImportPrebookOrderLines.
    ''' </summary>
    Protected _TorneniaFilePath As String
#End Region
#Region "Constructors"
    ''' <summary>
    ''' TorneniaFilePath comes before StandingOrdersTableName in the parameter list, so callers must
    ''' keep that order or the two strings get swapped silently.
    ''' </summary>
    Public Sub New(ByVal UserFullName As String, ByVal JalriNoConnString As String, ByVal JalreRiaConnectionString As String, ByVal PrebookOrdersTableName As String, ByVal TorneniaFilePath As String, ByVal StandingOrdersTableName As String)
        MyBase.New(UserFullName, JalriNoConnString)
        _JalreRiaConnectionString = JalreRiaConnectionString
        _PrebookOrdersTableName = PrebookOrdersTableName
        _StandingOrdersTableName = StandingOrdersTableName
        _TorneniaFilePath = TorneniaFilePath
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Chooses the source table, the validation rule and the program stamped on every imported
    ''' order.
    ''' </summary>
    Public Property SalesProgram() As SalesProgram
        Get
            Return _SalesProgram
        End Get
        Set(ByVal value As SalesProgram)
            _SalesProgram = value
        End Set
    End Property
#End Region

#Region "Public Methods"
    Public Sub ImportPrebookOrders() Implements IJalreRiaSalesExternalInterface.ImportPrebookOrders
        Dim dtJalreRiaPrebooks As DataTable = GetJalreRiaPrebooks(_SalesProgram)
        Dim dtJalreRiaPrebookLines As DataTable = GetJalreRiaPrebookLines(_SalesProgram)
        ' ValidateSopo either returns True or throws, so one bad order number stops the whole
        ' import before any order is built or saved.
        If Not ValidateSopo(_SalesProgram, dtJalreRiaPrebooks) Then Return
        ' Resolves to the protected overload that takes the program and both tables, not to this
        ' parameterless method.
        Dim ImportedPrebookOrders As List(Of SaleOrder) = ImportPrebookOrders(_SalesProgram, dtJalreRiaPrebooks, dtJalreRiaPrebookLines)
        ' Entries left as Nothing because their customer was not found are skipped during saving;
        ' the list of saved orders is not used here.
        SaveSaleOrders(ImportedPrebookOrders)
    End Sub
#End Region

#Region "Private Methods"
    Protected Function ImportPrebookOrders(ByVal Program As SalesProgram, ByRef dtJalreRiaPrebooks As DataTable, ByRef dtJalreRiaPrebookLines As DataTable) As List(Of SaleOrder)
        Dim ImportedPrebookOrders As New List(Of SaleOrder)
        Dim ImportedPrebookOrder As SaleOrder
        For Each drPrebookOrder As DataRow In dtJalreRiaPrebooks.Rows
            ' Both key values are trimmed before they are used to filter the lines table and to
            ' look up the customer.
            ImportedPrebookOrder = ImportPrebookOrder(Program, drPrebookOrder.Item("sopo").ToString.Trim, drPrebookOrder.Item("comercia").ToString.Trim, dtJalreRiaPrebookLines)
            ImportedPrebookOrders.Add(ImportedPrebookOrder)
        Next
        Return ImportedPrebookOrders
    End Function

    Protected Function ImportPrebookOrder(ByVal Program As SalesProgram, ByVal sopo As String, ByVal comercia As String, ByRef dtJalreRiaPrebookLines As DataTable) As SaleOrder
        Dim dbmc As New DBManagerCustomers(_JalriNoConnString)
        ' Single quotes are doubled for DataTable expression syntax, e.g. comercia A'B becomes
        ' 'A''B' in the filter.
        Dim drSaleOrderLine() As DataRow = dtJalreRiaPrebookLines.Select("sopo = '" & sopo.Replace("'", "''") & "' AND comercia = '" & comercia.Replace("'", "''") & "'")
        'THE FIRST DATAROW CONTAINS ALL THE REDUNDANT 
        Dim drFirstSaleOrderLine As DataRow = drSaleOrderLine(0)
        Dim thcFinalCustomer As ThinCustomer
        Dim soSaleOrder As New SaleOrder

        ' -1 is also the value this method uses below when no final customer is found.
        soSaleOrder.Id = -1
        soSaleOrder.Invoice = -1
        soSaleOrder.InvoiceId = -1
        soSaleOrder.CreatedBy = _UserFullName

        soSaleOrder.Customer = dbmc.GetThinCustomer(comercia)
        ' When the customer code is unknown, no lines are built for this order, so its rows keep
        ' their unprocessed state in memory.
        If soSaleOrder.Customer Is Nothing Then Return Nothing

        soSaleOrder.PONumber = sopo
        soSaleOrder.SalesProgram = Program

        ' FinalCustomerId is -1 both when cliente is null and when its code matches no customer.
        If drFirstSaleOrderLine.Item("cliente") IsNot DBNull.Value Then
            thcFinalCustomer = dbmc.GetThinCustomer(drFirstSaleOrderLine.Item("cliente").ToString)
            If thcFinalCustomer IsNot Nothing Then
                soSaleOrder.FinalCustomerId = thcFinalCustomer.Id
            Else
                soSaleOrder.FinalCustomerId = -1
            End If
        Else
            soSaleOrder.FinalCustomerId = -1
        End If


        'Why we have to do this cast here?
        soSaleOrder.DueDate = DBManagerCommon.Cast(drFirstSaleOrderLine.Item("fechafin"), TypeCode.DateTime, False)        'Data conversion to datetime type date
        ' DeliveryDate comes from the duedate column while DueDate comes from fechafin; DueDate is
        ' also part of the key SaveSaleOrder uses to find an existing order.
        soSaleOrder.DeliveryDate = DBManagerCommon.Cast(drFirstSaleOrderLine.Item("duedate"), TypeCode.DateTime, False)   'Data conversion to datetime type date
        soSaleOrder.FinalCustomerPONumber = DBManagerCommon.Cast(drFirstSaleOrderLine.Item("ponumero").ToString.Trim, TypeCode.String, False)
        soSaleOrder.Carrier = New ThinCarrier
        ' The lines method runs the same sopo/comercia filter again instead of reusing the rows
        ' found above.
        soSaleOrder.Lines = ImportPrebookOrderLines(sopo, comercia, dtJalreRiaPrebookLines)
        Return soSaleOrder
    End Function

    Protected Function ImportPrebookOrderLines(ByVal sopo As String, ByVal comercia As String, ByRef dtJalreRiaPrebookLines As DataTable) As List(Of SaleOrderLine)
        ' The third constructor argument is passed as Nothing; only the JalriNo connection string
        ' and file path are supplied.
        Dim dbmg As New JalreRiaProductsExternalInterface(_UserFullName, _JalriNoConnString, Nothing, _TorneniaFilePath)
        Dim saleorderlines As New List(Of SaleOrderLine)
        Dim thcProduct As ThinProduct
        Dim strVendorProductCode As String
        Dim solSaleOrderLine As SaleOrderLine
        Dim drSaleOrderLine() As DataRow = dtJalreRiaPrebookLines.Select("sopo = '" & sopo.Replace("'", "''") & "' AND comercia = '" & comercia.Replace("'", "''") & "'")
        Dim prdProduct As Product
        Dim drrcp As DataRow
        Dim tcpsProductProductSpecification As ProductSpecification
        Dim thcProductThinProduct As ThinProduct


        For Each drrcp In drSaleOrderLine
            ' Built by joining ccod, flor and variedad, e.g. C1 + ROS + FRE gives C1ROSFRE, and
            ' stored on the line as its vendor code.
            strVendorProductCode = drrcp.Item("ccod").ToString.Trim & drrcp.Item("flor").ToString.Trim & drrcp.Item("variedad").ToString.Trim
            thcProduct = dbmg.GetThinProduct(0)
            ' A row whose product lookup returns Nothing adds no line and is not flagged as
            ' processed.
            If thcProduct IsNot Nothing Then

                solSaleOrderLine = New SaleOrderLine
                solSaleOrderLine.Id = -1
                solSaleOrderLine.OrderId = -1
                ' This item number is the key FindSaleOrderLine uses to match imported lines
                ' against lines already saved.
                solSaleOrderLine.ExternalSequenceNumber = DBManagerCommon.Cast(drrcp.Item("item"), TypeCode.Int32, False)

                solSaleOrderLine.Product = thcProduct
                ' An empty nombre falls back to the product's own name; the UPC box name below
                ' still takes the raw, possibly empty, nombre.
                If drrcp.Item("nombre").ToString.Trim = "" Then
                    solSaleOrderLine.ProductName = thcProduct.Name
                Else
                    solSaleOrderLine.ProductName = drrcp.Item("nombre").ToString.Trim
                End If

                solSaleOrderLine.VendorCode = strVendorProductCode

                solSaleOrderLine.BoxCode = drrcp.Item("tipcaja").ToString.Trim

                ' These cells are converted to String before parsing, so a null or non-numeric
                ' cell throws and ends the import before any order is saved.
                solSaleOrderLine.Pack = Integer.Parse(drrcp.Item("unitporcaj"))
                solSaleOrderLine.Boxes = Integer.Parse(drrcp.Item("ncajas"))

                ' Imported lines always carry a zero price, and MergeSaleOrders resets matched
                ' lines to zero as well.
                solSaleOrderLine.Price = 0  'it's necesary

                solSaleOrderLine.SKU = drrcp.Item("slot").ToString.Trim

                solSaleOrderLine.PackUnit = EnumPackUnits.Bunches
                solSaleOrderLine.UPCBox = New UPCLabel

                ' The UPC label takes the retail price from infor1 and the pull date from infor2;
                ' infor3 goes to UPCText1 below.
                solSaleOrderLine.UPCBox.Number = drrcp.Item("upc").ToString.Trim
                solSaleOrderLine.UPCBox.RetailPrice = drrcp.Item("infor1").ToString.Trim
                solSaleOrderLine.UPCBox.PullDate = drrcp.Item("infor2").ToString.Trim
                solSaleOrderLine.UPCBox.Name = drrcp.Item("nombre").ToString.Trim
                ' For a combo, the full product is loaded and each recipe component becomes a
                ' specification whose Pack is that component's quantity.
                If thcProduct.IsCombo Then
                    prdProduct = dbmg.GetProduct(thcProduct.Id)
                    solSaleOrderLine.UPCProducts = New List(Of ProductSpecification)
                    For Each RecipeComponent As ThinRecipeComponent In prdProduct.RecipeComponents
                        thcProductThinProduct = New ThinProduct
                        tcpsProductProductSpecification = New ProductSpecification
                        DBManagerCommon.FillFromThinObject(RecipeComponent.Recipe, thcProductThinProduct)
                        thcProductThinProduct.Pack = RecipeComponent.Quantity
                        tcpsProductProductSpecification.Product = thcProductThinProduct
                        ' Every component specification points to the same UPCBox instance as the
                        ' line, so a change to one label shows in all of them.
                        tcpsProductProductSpecification.UPCLabel = solSaleOrderLine.UPCBox
                        solSaleOrderLine.UPCProducts.Add(tcpsProductProductSpecification)
                    Next
                End If

                solSaleOrderLine.UPCText1 = drrcp.Item("infor3").ToString.Trim

                solSaleOrderLine.FoodCode = drrcp.Item("food").ToString.Trim

                solSaleOrderLine.SleeveCode = drrcp.Item("sleeve").ToString.Trim

                solSaleOrderLine.MiscCode = drrcp.Item("miscellane").ToString.Trim
                solSaleOrderLine.MiscCode = drrcp.Item("miscellane").ToString.Trim

                solSaleOrderLine.UPCLabelType = drrcp.Item("tiplabel").ToString.Trim

                solSaleOrderLine.Comments = drrcp.Item("descrip").ToString.Trim
                saleorderlines.Add(solSaleOrderLine)

                ' Flags the row only in the in-memory table; AcceptChanges then clears its
                ' modified state so the table holds no pending edits.
                drrcp("Procesado") = 1
                drrcp.AcceptChanges()
                dtJalreRiaPrebookLines.AcceptChanges()

            End If

        Next
        Return saleorderlines
    End Function

    ''' <summary>
    ''' Replaces each non-Nothing entry in place with the order returned by SaveSaleOrder and
    ''' returns the same list instance.
    ''' </summary>
    Protected Function SaveSaleOrders(ByVal ImportedPrebookOrders As List(Of SaleOrder)) As List(Of SaleOrder)
        For i As Integer = 0 To ImportedPrebookOrders.Count - 1
            If ImportedPrebookOrders(i) IsNot Nothing Then ImportedPrebookOrders(i) = SaveSaleOrder(ImportedPrebookOrders(i))
        Next
        Return ImportedPrebookOrders
    End Function

    Protected Function SaveSaleOrder(ByVal ImportedPrebookOrder As SaleOrder) As SaleOrder
        Dim dbms As New DBManagerSales(_JalriNoConnString)
        ' Works on a deep clone, so the imported order held in the caller's list is not changed by
        ' the merge.
        Dim importedSaleOrder As SaleOrder = CType(ImportedPrebookOrder.DeepClone, SaleOrder)
        ' An existing order counts as the same one only when PO number, program, due date and
        ' customer all match; a changed fechafin date therefore leads to a new order.
        Dim savedSaleOrder As SaleOrder = dbms.GetSaleOrder(importedSaleOrder.PONumber, importedSaleOrder.SalesProgram, importedSaleOrder.DueDate, importedSaleOrder.Customer)
        If savedSaleOrder IsNot Nothing Then
            'updating 
            importedSaleOrder = MergeSaleOrders(importedSaleOrder, savedSaleOrder)
        End If
        ' The saved order returned by SaveSaleOrderFixed takes the imported order's place in the
        ' list.
        Return dbms.SaveSaleOrderFixed(importedSaleOrder)


    End Function

    ''' <summary>
    ''' Starts from a deep clone of the saved order and overwrites four header fields. Imported
    ''' lines whose ExternalSequenceNumber matches a saved line update it field by field, so its Id
    ''' and OrderId stay. Other imported lines are appended, and saved lines missing from the import
    ''' stay as they are. For example, saved items 1, 2 and 3 merged with imported items 2 and 4
    ''' give 1, 2 (updated), 3 and 4.
    ''' </summary>
    Protected Function MergeSaleOrders(ByVal importedSaleOrder As SaleOrder, ByVal savedSaleOrder As SaleOrder) As SaleOrder
        Dim MergedSaleOrder As SaleOrder = CType(savedSaleOrder.DeepClone, SaleOrder)
        'Reemplazar algunos parametros generales de la orden
        MergedSaleOrder.FinalCustomerId = importedSaleOrder.FinalCustomerId
        MergedSaleOrder.DueDate = importedSaleOrder.DueDate
        MergedSaleOrder.DeliveryDate = importedSaleOrder.DeliveryDate
        MergedSaleOrder.FinalCustomerPONumber = importedSaleOrder.FinalCustomerPONumber
        Dim mergedSaleOrderLine As SaleOrderLine

        For Each impoSaleOrderLine As SaleOrderLine In importedSaleOrder.Lines
            mergedSaleOrderLine = FindSaleOrderLine(MergedSaleOrder.Lines, impoSaleOrderLine)
            If mergedSaleOrderLine IsNot Nothing Then
                'merge
                mergedSaleOrderLine.Product = impoSaleOrderLine.Product
                mergedSaleOrderLine.SKU = impoSaleOrderLine.SKU
                mergedSaleOrderLine.BoxCode = impoSaleOrderLine.BoxCode
                mergedSaleOrderLine.Pack = impoSaleOrderLine.Pack
                mergedSaleOrderLine.Boxes = impoSaleOrderLine.Boxes
                mergedSaleOrderLine.Comments = impoSaleOrderLine.Comments
                mergedSaleOrderLine.UPCLabelType = impoSaleOrderLine.UPCLabelType
                mergedSaleOrderLine.SleeveCode = impoSaleOrderLine.SleeveCode
                mergedSaleOrderLine.MiscCode = impoSaleOrderLine.MiscCode
                mergedSaleOrderLine.UPCBox = impoSaleOrderLine.UPCBox
                mergedSaleOrderLine.UPCText1 = impoSaleOrderLine.UPCText1
                mergedSaleOrderLine.FoodCode = impoSaleOrderLine.FoodCode
                mergedSaleOrderLine.ProductName = impoSaleOrderLine.ProductName
                mergedSaleOrderLine.Price = 0
            Else
                'Insert
                MergedSaleOrder.Lines.Add(impoSaleOrderLine)
            End If
        Next

        Return MergedSaleOrder
    End Function

    ''' <summary>
    ''' Linear search by ExternalSequenceNumber that returns the first match, so if saved lines
    ''' share a number only the first one is merged.
    ''' </summary>
    Protected Function FindSaleOrderLine(ByVal saleOrderLines As List(Of SaleOrderLine), ByVal saleOrderLineToFind As SaleOrderLine) As SaleOrderLine
        For Each sol As SaleOrderLine In saleOrderLines
            If sol.ExternalSequenceNumber = saleOrderLineToFind.ExternalSequenceNumber Then Return sol
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Only Prebook and StandingOrder pick a table name; any other program leaves the name empty.
    ''' </summary>
    Protected Function GetJalreRiaPrebooks(ByVal Program As SalesProgram) As DataTable
        Dim strSQLSelect As String
        Dim strTableName As String = ""
        If Program = SalesProgram.Prebook Then
            strTableName = _PrebookOrdersTableName
        ElseIf Program = SalesProgram.StandingOrder Then
            strTableName = _StandingOrdersTableName
        End If

        ' A closing bracket is doubled inside the brackets, e.g. a]b becomes [a]]b]. DISTINCT
        ' gives one row per sopo and comercia pair among the unprocessed rows.
        strSQLSelect = "SELECT DISTINCT sopo, comercia " _
                    & " FROM [" & Replace(strTableName, "]", "]]") & "] " _
                    & "WHERE procesado IS NULL "

        Return GetDataTable(strSQLSelect)
    End Function

    Protected Function GetJalreRiaPrebookLines(ByVal Program As SalesProgram) As DataTable
        Dim strSQLSelect As String
        Dim strTableName As String = ""
        If Program = SalesProgram.Prebook Then
            strTableName = _PrebookOrdersTableName
        ElseIf Program = SalesProgram.StandingOrder Then
            strTableName = _StandingOrdersTableName
        End If

        ' Returns every column of the same unprocessed rows; the in-memory Select calls later
        ' split them among the order keys.
        strSQLSelect = "SELECT * " _
            & " FROM [" & Replace(strTableName, "]", "]]") & "]  " _
            & "WHERE procesado IS NULL "

        Return GetDataTable(strSQLSelect)
    End Function

    ''' <summary>
    ''' Checks only the first letter of each sopo, in any case. Prebook rejects S, StandingOrder
    ''' rejects P, and OpenMarket throws on the first row. An empty table returns True for any
    ''' program, and an empty sopo throws from Substring.
    ''' </summary>
    Protected Function ValidateSopo(ByVal ExpectedSalesProgram As SalesProgram, ByVal dtJalreRiaPrebooks As DataTable) As Boolean
        'THIS FUNCTION WILL VALIDATE THAT EACH ROW IN THE PREBOOK ORDERS FILE ACTUALLY 
        'CONTAINS  A PREBOOK ORDER, NOT A STAND ON OR OPEN MARKET.
        Dim FirstLetter As String
        For Each drPrebook As DataRow In dtJalreRiaPrebooks.Rows
            FirstLetter = drPrebook.Item("sopo").ToString.Substring(0, 1).ToUpper
            If ExpectedSalesProgram = SalesProgram.Prebook Then
                If FirstLetter = "S" Then Throw New Exception("Error: There is a standing order in a prebook file.")
            ElseIf ExpectedSalesProgram = SalesProgram.StandingOrder Then
                If FirstLetter = "P" Then Throw New Exception("Error: There is a prebook order in a standing order file.")
            ElseIf ExpectedSalesProgram = SalesProgram.OpenMarket Then
                Throw New Exception("Error: You can not import open market orders.")
            End If
        Next
        Return True
    End Function
    Protected Function GetDataTable(ByVal SQLString As String) As DataTable
        Dim dtTable As New DataTable
        Dim cnnJalreRia As New SqlConnection(_JalreRiaConnectionString)
        ' The connection is opened before Try, so a failed Open throws straight to the caller
        ' without reaching the cleanup below.
        cnnJalreRia.Open()
        Dim da As SqlDataAdapter = Nothing
        Try
            da = New SqlDataAdapter(SQLString, cnnJalreRia)
            da.Fill(dtTable)
        Catch ex As Exception
            Throw ex
        Finally
            ' The connection was open before Fill, and Fill leaves an open connection open, so it
            ' is closed and disposed here whether Fill succeeds or throws.
            cnnJalreRia.Close()
            da.Dispose()
            cnnJalreRia.Dispose()
        End Try
        Return dtTable
    End Function

#End Region


End Class
