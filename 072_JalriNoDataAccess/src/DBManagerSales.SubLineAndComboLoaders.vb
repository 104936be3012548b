' Turns rows from sales queries into business objects: sale order sub-lines, order lines built
' from guesstimate rows, per-store line entries, and UPC labels for the components of combo
' products. Each loader reads the row the caller has already positioned (after Read or from a
' DataRow) by column name, and returns a new object without advancing the reader. The two UPC
' label loaders pick one entry out of "¦"-separated column values, so a single row can carry label
' data for several combo components in component order. The guesstimate loader also calls the
' products data layer through its own DBManagerProducts on the same connection string, so each row
' costs extra product queries.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities

Partial Public Class DBManagerSales
    Inherits Common.DataAccess.DBManagerCommon

#Region " Load Methods "
    
    ''' <summary>
    ''' Maps the current reader row onto a new SaleOrderSubLine field by field; every column named
    ''' here must exist in the result set, because IDataReader.Item throws for an unknown name. Most
    ''' values go through the inherited Cast helper, but ExternalSequenceNumber and
    ''' CustomerUnitPrice get their own DBNull handling below.
    ''' </summary>
    Private Function LoadSaleOrderSubLine(ByVal DataReader As IDataReader) As SaleOrderSubLine
        Dim saleOrderSubLine As New SaleOrderSubLine

        saleOrderSubLine.Id = Cast(DataReader.Item("OrderSubLineId"), TypeCode.Int32, False)
        saleOrderSubLine.OrderId = Cast(DataReader.Item("OrderId"), TypeCode.Int32, False)
        saleOrderSubLine.OrderLineId = Cast(DataReader.Item("LineId"), TypeCode.Int32, False)
        saleOrderSubLine.PONumber = Cast(DataReader.Item("PONumber"), TypeCode.String, False)
        saleOrderSubLine.ShipToName = Cast(DataReader.Item("ShipToName"), TypeCode.String, False)
        saleOrderSubLine.Boxes = Cast(DataReader.Item("Boxes"), TypeCode.Int32, False)
        saleOrderSubLine.LabelsPrinted = Cast(DataReader.Item("LabelsPrinted"), TypeCode.Int32, False)
        saleOrderSubLine.CreationDate = Cast(DataReader.Item("DateCreated"), TypeCode.DateTime, False)
        ' This column is parsed with Int32.Parse instead of Cast, so the DBNull test is required;
        ' without it the implicit string conversion of DBNull would throw. Non-numeric text in the
        ' column still throws a FormatException here.
        If DataReader.Item("ExternalSequenceNumber") IsNot System.DBNull.Value Then
            saleOrderSubLine.ExternalSequenceNumber = Int32.Parse(DataReader.Item("ExternalSequenceNumber"))
        Else
            ' Nothing assigns the default value of the property's type.
            saleOrderSubLine.ExternalSequenceNumber = Nothing
        End If
        
        saleOrderSubLine.BoxesCancelled = Cast(DataReader.Item("BoxesCancelled"), TypeCode.Int32, False)
        saleOrderSubLine.ShipMethod = Cast(DataReader.Item("ShipMethod"), TypeCode.String, False)
        saleOrderSubLine.ShipMethodCode = Cast(DataReader.Item("ShipMethodCode"), TypeCode.String, False)
        saleOrderSubLine.ShipToLine = Cast(DataReader.Item("ShipToLine"), TypeCode.String, False)
        saleOrderSubLine.ShipToLine2 = Cast(DataReader.Item("ShipToLine2"), TypeCode.String, False)
        saleOrderSubLine.ShipToLine3 = Cast(DataReader.Item("ShipToLine3"), TypeCode.String, False)
        saleOrderSubLine.ShipToCity = Cast(DataReader.Item("ShipToCity"), TypeCode.String, False)
        saleOrderSubLine.ShipToState = Cast(DataReader.Item("ShipToState"), TypeCode.String, False)
        saleOrderSubLine.ShipToZip = Cast(DataReader.Item("ShipToZip"), TypeCode.String, False)
        saleOrderSubLine.ShipToCountry = Cast(DataReader.Item("ShipToCountry"), TypeCode.String, False)
        saleOrderSubLine.ShipToPhone = Cast(DataReader.Item("ShipToPhone"), TypeCode.String, False)
        saleOrderSubLine.ShipToAttention = Cast(DataReader.Item("ShipToAttention"), TypeCode.String, False)
        saleOrderSubLine.Title = Cast(DataReader.Item("Title"), TypeCode.String, False)
        saleOrderSubLine.GiftOrder = Cast(DataReader.Item("GiftOrder"), TypeCode.Boolean, False)
        saleOrderSubLine.GiftMessage = Cast(DataReader.Item("GiftMessage"), TypeCode.String, False)
        saleOrderSubLine.Cost = Cast(DataReader.Item("Cost"), TypeCode.Decimal, False)
        saleOrderSubLine.CustomerOrderNumber = Cast(DataReader.Item("CustomerOrderNumber"), TypeCode.String, False)
        saleOrderSubLine.Warehouse = Cast(DataReader.Item("Warehouse"), TypeCode.String, False)
        saleOrderSubLine.BillTo = Cast(DataReader.Item("BillTo"), TypeCode.String, False)
        saleOrderSubLine.BillToLocation = Cast(DataReader.Item("BillToLocation"), TypeCode.String, False)
        saleOrderSubLine.BillToAddressLine1 = Cast(DataReader.Item("BillToAddressLine1"), TypeCode.String, False)
        saleOrderSubLine.BillToAddressLine2 = Cast(DataReader.Item("BillToAddressLine2"), TypeCode.String, False)
        saleOrderSubLine.BillToAddressLine3 = Cast(DataReader.Item("BillToAddressLine3"), TypeCode.String, False)
        saleOrderSubLine.BillToCityName = Cast(DataReader.Item("BillToCityName"), TypeCode.String, False)
        saleOrderSubLine.BillToState = Cast(DataReader.Item("BillToState"), TypeCode.String, False)
        saleOrderSubLine.BillToZip = Cast(DataReader.Item("BillToZip"), TypeCode.String, False)
        saleOrderSubLine.BillToCountryCode = Cast(DataReader.Item("BillToCountryCode"), TypeCode.String, False)
        saleOrderSubLine.BillToCountryName = Cast(DataReader.Item("BillToCountryName"), TypeCode.String, False)
        saleOrderSubLine.AuthorName = Cast(DataReader.Item("AuthorName"), TypeCode.String, False)
        saleOrderSubLine.BindingCode = Cast(DataReader.Item("BindingCode"), TypeCode.String, False)
        saleOrderSubLine.SellerOfRecord = Cast(DataReader.Item("SellerOfRecord"), TypeCode.String, False)
        ' When the column is DBNull the property is not touched and keeps whatever value a new
        ' SaleOrderSubLine starts with, rather than being forced to a default.
        If DataReader.Item("CustomerUnitPrice") IsNot System.DBNull.Value Then saleOrderSubLine.CustomerUnitPrice = Cast(DataReader.Item("CustomerUnitPrice"), TypeCode.Decimal, False)

        Return saleOrderSubLine
    End Function

    
    ''' <summary>
    ''' Builds an order line from a guesstimate row rather than from a stored order line, so Id and
    ''' OrderId are set to -1 instead of database keys, BoxesAssigned starts at 0 and SKU is empty.
    ''' The product is resolved through a separate products manager, and for a combo the full
    ''' product is loaded as well to build one ProductSpecification per recipe component.
    ''' </summary>
    Private Function LoadSaleOrderLineFromGuesstimate(ByVal DataReader As IDataReader) As SaleOrderLine
        Dim saleOrderLine As New SaleOrderLine
        Dim dbMgr As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)

        saleOrderLine.Id = -1
        saleOrderLine.OrderId = -1
        ' These columns are assigned directly and rely on Visual Basic implicit conversion, so a
        ' DBNull in GuesstimateLineId, Pack, PackUnit, Price or Boxes throws an
        ' InvalidCastException instead of producing a default.
        saleOrderLine.GuesstimateLineId = DataReader("GuesstimateLineId")
        saleOrderLine.Pack = DataReader("Pack")
        saleOrderLine.PackUnit = DataReader("PackUnit")
        saleOrderLine.Price = DataReader("Price")
        ' CStr on DBNull throws, so Name and BoxCode must be non-null in the query; Trim removes
        ' padding from fixed-width text.
        saleOrderLine.ProductName = CStr(DataReader("Name")).Trim
        saleOrderLine.BoxCode = CStr(DataReader("BoxCode")).Trim
        saleOrderLine.Boxes = DataReader("Boxes")
        saleOrderLine.BoxesAssigned = 0
        ' One product lookup per row; the thin product is what the IsCombo test below reads.
        saleOrderLine.Product = dbMgr.GetThinProduct(DataReader("RecipeId"))
        saleOrderLine.SKU = ""
        saleOrderLine.UPCBox = New UPCLabel

        ' Only combos get UPCProducts; for other products the list is left as the new
        ' SaleOrderLine provides it. The combo's full product is fetched again by Id because the
        ' component list comes from the full Product, not the thin one.
        If saleOrderLine.Product.IsCombo Then
            Dim ccIndex As Integer = 0
            Dim combo As Product = dbMgr.GetProduct(saleOrderLine.Product.Id)
            saleOrderLine.UPCProducts = New List(Of ProductSpecification)
            For Each recipeComponent As Products.BusinessEntities.ThinRecipeComponent In combo.RecipeComponents
                Dim comp = New ThinProduct
                Dim prodSpec As New ProductSpecification
                Dim recipe As Recipe = recipeComponent.Recipe
                ' Populates the new ThinProduct from the component's recipe; this must run before
                ' Pack is set, so the quantity below is not overwritten.
                DBManagerCommon.FillFromThinObject(recipe, comp)
                ' Pack holds the component quantity within the combo, e.g. a component listed with
                ' Quantity 3 gives a ThinProduct whose Pack is 3.
                comp.Pack = recipeComponent.Quantity
                prodSpec.Product = comp
                ' Only the label name is filled here; the number, price and pull date are left
                ' empty.
                Dim upcLabel As New UPCLabel With {
                    .Name = comp.Name}
                prodSpec.UPCLabel = upcLabel
                ccIndex += 1
                saleOrderLine.UPCProducts.Add(prodSpec)
            Next
        End If

        Return saleOrderLine
    End Function

    
    ''' <summary>
    ''' Reader overload. The UPC, UPCName, AlternativeUPCNameBox, RetailPrice and PullDate columns
    ''' hold "¦"-separated lists, and Index chooses the zero-based entry. For example, with UPC "111
    ''' ¦ 222", Index 1 gives "222" after Trim, while Index 2 gives "" because the split has only 2
    ''' parts. Each field sits in its own Try, so a failing or missing column blanks only that
    ''' field.
    ''' </summary>
    Private Function LoadComboProductComponentUPCLabel(ByVal DataReader As IDataReader, ByVal Index As Integer) As UPCLabel
        Dim upcLabel As New UPCLabel

        Dim upcNumber As String
        Dim upcName As String
        Dim upcAlternativeName As String
        Dim upcPrice As String
        Dim upcPullDate As String
        Dim upcComments As String

        ' UPC
        Try
            ' A DBNull value turns into an empty string through ToString, so the length test sends
            ' it to the empty branch; the part-count test prevents an index past the end of the
            ' split array.
            If DataReader.Item("UPC").ToString().Length > 0 AndAlso DataReader.Item("UPC").ToString().Split({"¦"c}).Length > Index Then
                upcNumber = DataReader.Item("UPC").ToString().Split({"¦"c})(Index).Trim()
            Else
                upcNumber = ""
            End If

        Catch ex As Exception
            upcNumber = ""
        End Try

        ' UPCName
        Try
            If DataReader.Item("UPCName").ToString().Length > 0 AndAlso DataReader.Item("UPCName").ToString().Split({"¦"c}).Length > Index Then
                upcName = DataReader.Item("UPCName").ToString().Split({"¦"c})(Index).Trim()
            Else
                upcName = ""
            End If
        Catch ex As Exception
            upcName = ""
        End Try

        ' AlternativeUPCNameBox
        Try
            ' Only this column is checked against the schema table first, so result sets that lack
            ' it give an empty alternative name without going through the exception path; the
            ' other columns rely on the Catch when missing.
            If DataReader.GetSchemaTable().Select("ColumnName='AlternativeUPCNameBox'").Length > 0 Then
                If DataReader.Item("AlternativeUPCNameBox").ToString().Length > 0 AndAlso DataReader.Item("AlternativeUPCNameBox").ToString().Split({"¦"c}).Length > Index Then
                    upcAlternativeName = DataReader.Item("AlternativeUPCNameBox").ToString().Split({"¦"c})(Index).Trim()
                Else
                    upcAlternativeName = ""
                End If
            Else
                upcAlternativeName = ""
            End If
        Catch ex As Exception
            upcAlternativeName = ""
        End Try

        ' RetailPrice
        Try
            If DataReader.Item("RetailPrice").ToString().Length > 0 AndAlso DataReader.Item("RetailPrice").ToString().Split({"¦"c}).Length > Index Then
                upcPrice = DataReader.Item("RetailPrice").ToString().Split({"¦"c})(Index).Trim()
            Else
                upcPrice = ""
            End If
        Catch ex As Exception
            upcPrice = ""
        End Try

        ' PullDate
        Try
            If DataReader.Item("PullDate").ToString().Length > 0 AndAlso DataReader.Item("PullDate").ToString().Split({"¦"c}).Length > Index Then
                upcPullDate = DataReader.Item("PullDate").ToString().Split({"¦"c})(Index).Trim()
            Else
                upcPullDate = ""
            End If
        Catch ex As Exception
            upcPullDate = ""
        End Try

        ' UPCComments
        Try
            ' Comments are not split by component, so every index gets the whole trimmed value of
            ' the column.
            upcComments = DataReader.Item("UPCComments").ToString().Trim()
        Catch ex As Exception
            upcComments = ""
        End Try

        upcLabel.Name = upcName
        upcLabel.Number = upcNumber
        upcLabel.RetailPrice = upcPrice
        upcLabel.PullDate = upcPullDate
        upcLabel.Comments = upcComments
        upcLabel.AlternativeUPCName = upcAlternativeName

        Return upcLabel
    End Function

    
    ''' <summary>
    ''' DataRow overload with the same splitting and indexing rules as the reader version. There is
    ''' no schema check for AlternativeUPCNameBox here; if the table lacks that column, the DataRow
    ''' indexer throws and the Catch sets an empty string.
    ''' </summary>
    Private Function LoadComboProductComponentUPCLabel(ByVal orderLine As DataRow, ByVal Index As Integer) As UPCLabel
        Dim upcLabel As New UPCLabel

        Dim upcNumber As String
        Dim upcName As String
        Dim upcAlternativeName As String
        Dim upcPrice As String
        Dim upcPullDate As String
        Dim upcComments As String

        ' UPC
        Try
            If orderLine("UPC").ToString().Length > 0 AndAlso orderLine("UPC").ToString().Split({"¦"c}).Length > Index Then
                upcNumber = orderLine("UPC").ToString().Split({"¦"c})(Index).Trim()
            Else
                upcNumber = ""
            End If

        Catch ex As Exception
            upcNumber = ""
        End Try

        ' UPCName
        Try
            If orderLine("UPCName").ToString().Length > 0 AndAlso orderLine("UPCName").ToString().Split({"¦"c}).Length > Index Then
                upcName = orderLine("UPCName").ToString().Split({"¦"c})(Index).Trim()
            Else
                upcName = ""
            End If
        Catch ex As Exception
            upcName = ""
        End Try

        ' AlternativeUPCNameBox
        Try
            If orderLine("AlternativeUPCNameBox").ToString().Length > 0 AndAlso orderLine("AlternativeUPCNameBox").ToString().Split({"¦"c}).Length > Index Then
                upcAlternativeName = orderLine("AlternativeUPCNameBox").ToString().Split({"¦"c})(Index).Trim()
            Else
                upcAlternativeName = ""
            End If
        Catch ex As Exception
            upcAlternativeName = ""
        End Try

        ' RetailPrice
        Try
            If orderLine("RetailPrice").ToString().Length > 0 AndAlso orderLine("RetailPrice").ToString().Split({"¦"c}).Length > Index Then
                upcPrice = orderLine("RetailPrice").ToString().Split({"¦"c})(Index).Trim()
            Else
                upcPrice = ""
            End If
        Catch ex As Exception
            upcPrice = ""
        End Try

        ' PullDate
        Try
            If orderLine("PullDate").ToString().Length > 0 AndAlso orderLine("PullDate").ToString().Split({"¦"c}).Length > Index Then
                upcPullDate = orderLine("PullDate").ToString().Split({"¦"c})(Index).Trim()
            Else
                upcPullDate = ""
            End If
        Catch ex As Exception
            upcPullDate = ""
        End Try

        ' UPCComments
        Try
            ' As in the reader overload, the full comment text is shared by every component index.
            upcComments = orderLine("UPCComments").ToString().Trim()
        Catch ex As Exception
            upcComments = ""
        End Try

        upcLabel.Name = upcName
        upcLabel.Number = upcNumber
        upcLabel.RetailPrice = upcPrice
        upcLabel.PullDate = upcPullDate
        upcLabel.Comments = upcComments
        upcLabel.AlternativeUPCName = upcAlternativeName

        Return upcLabel
    End Function

    
    ''' <summary>
    ''' Maps one reader row to a ThinSaleOrderLineStore, where StoreId comes from the CustomerId
    ''' column. Boxes, Price and BoxesInvoiced fall back to 0 on DBNull. StoreId is assigned
    ''' directly, so a DBNull there throws.
    ''' </summary>
    Private Function LoadSaleOrderLineStore(ByVal DataReader As IDataReader) As ThinSaleOrderLineStore
        Dim saleOrderLineStore As New ThinSaleOrderLineStore

        saleOrderLineStore.LineId = Cast(DataReader.Item("LineId"), TypeCode.Int32, False)
        saleOrderLineStore.StoreId = DataReader("CustomerId")
        If DataReader.Item("Boxes") Is System.DBNull.Value Then
            saleOrderLineStore.Boxes = 0
        Else
            ' Boxes and Price are assigned without Cast, so any non-null value goes through
            ' implicit conversion to the property types.
            saleOrderLineStore.Boxes = DataReader.Item("Boxes")
        End If
        If DataReader.Item("Price") Is System.DBNull.Value Then
            saleOrderLineStore.Price = 0
        Else
            saleOrderLineStore.Price = DataReader.Item("Price")
        End If
        saleOrderLineStore.ExternalSequenceNumber = Cast(DataReader.Item("ExternalSequenceNumber"), TypeCode.Int32, False)
        ' GoalUnits is the only Cast call in this method that passes True as the last argument.
        saleOrderLineStore.GoalUnits = Cast(DataReader.Item("GoalUnits"), TypeCode.Decimal, True)
        ' BoxesInvoiced is tested for DBNull before Cast, so a null value always gives 0 here,
        ' whatever Cast itself does with DBNull.
        If DataReader.Item("BoxesInvoiced") Is System.DBNull.Value Then
            saleOrderLineStore.BoxesInvoiced = 0
        Else
            saleOrderLineStore.BoxesInvoiced = Cast(DataReader.Item("BoxesInvoiced"), TypeCode.Int32, False)
        End If
        Return saleOrderLineStore
    End Function

#End Region

End Class
