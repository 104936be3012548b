' Builds placeholder sale-order lines from product recipe ids, totals flower stems per product
' from the recipe and combo tables, turns an ordinary order into a single-store multi-store order,
' counts distinct stores with order lines in a date range, and moves lines into a child order.
' Most query methods open their own connection, build SQL by concatenating ids and dates, and map
' a null or failed scalar result to zero. The GetStems overload that takes a SqlCommand runs on
' whatever connection and transaction the caller attached to it. SaveChildSaleOrder checks
' HasInvoice and HasBillOfLading before opening its own transaction, then does every insert,
' update and report write inside that one transaction. ConvertToMultiStoreOrder calls
' IsMultiStoreOrder, GetSaleOrder and UpdateSaleOrder, and changes only orders that are not yet
' flagged.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.Integration.Core.Connector
Imports JalriNo.Integration.Core.Utils
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Tools
Imports ThinStoreOrder = JalriNo.BusinessEntities.ThinStoreOrder

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "Database Related Methods"

    ''' <summary>
    ''' Returns one unsaved line per id, in input order. Duplicate ids give duplicate lines, and an
    ''' empty list gives an empty result. Each line carries the loaded ThinProduct plus its name and
    ''' pack, with zero boxes and price and empty codes.
    ''' </summary>
    Public Function GetSaleOrderLinesFromProductRecipeIds(ByVal ProductRecipeIds As List(Of Integer)) As List(Of SaleOrderLine)
        Dim dbProducts As New DBManagerProducts(Me.ConnString)
        Dim ptLines As New List(Of SaleOrderLine)
        Dim ptLine As SaleOrderLine
        Dim pt As ThinProduct

        For Each ProductRecipeId As Integer In ProductRecipeIds
            ' Makes one GetThinProduct call per id, so N ids cost N product lookups.
            pt = dbProducts.GetThinProduct(ProductRecipeId)

            ptLine = New SaleOrderLine
            ptLine.Product = pt
            ' An Id of -1 is the same marker SaveChildSaleOrder reads as a record that has not
            ' been stored yet.
            ptLine.Id = -1
            ptLine.OrderId = -1
            ptLine.Boxes = 0
            ptLine.Price = 0.0
            ptLine.SKU = ""
            ptLine.BoxCode = ""
            ptLine.UPCBox = New UPCLabel
            ptLine.ProductName = pt.Name
            ptLine.Pack = pt.Pack
            ' Only combo products get their component UPC specifications. Other products keep
            ' whatever UPCProducts value SaleOrderLine starts with.
            If pt.IsCombo = True Then
                ptLine.UPCProducts = dbProducts.GetComboProductsSpecifications(pt.Id)
            End If

            ptLines.Add(ptLine)
        Next

        Return ptLines

    End Function

    ''' <summary>
    ''' Uses the same query shape as GetStems, but both branches keep only flower recipes of the
    ''' type filtered below. The result is the rose stem total for one product, or 0.
    ''' </summary>
    Private Function GetRoseStems(Product As ThinProduct) As Integer
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim Query As String

        Dim Stems As Integer
        Dim DBPR As New DBManagerProducts(connectionString)
        ' The active product model decides what goes into the CTE. Under FlowerRecipe, T holds the
        ' individual-recipe sum and the combo sum. Otherwise T holds only the combo sum.
        Dim ActiveProductModel As ActiveProductModel = DBPR.GetActiveProductModel
        ' Worked example: a combo holding 3 of a 12-stem recipe and 2 of a 10-stem recipe gives
        ' 3*12 + 2*10 = 56 from the combo branch. If the individual branch matches no rows, its
        ' SUM is NULL and the outer SUM skips it, leaving 56.
        Query = " WITH T AS ("
        ' Individual products
        If ActiveProductModel = JalriNo.Enums.ActiveProductModel.FlowerRecipe Then
            Query = Query & "SELECT SUM(tblFlowerRecipes.Stems) AS Stems"
            Query = Query & " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
            Query = Query & " WHERE RecipeId = " & Product.Id.ToString
            Query = Query & " AND tblFlowerRecipes.TypeId = 15" ' Rose only stems
            Query = Query & " UNION ALL "
        End If
        ' Combos
        Query = Query & "SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems"
        Query = Query & " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN"
        Query = Query & " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
        Query = Query & " WHERE ComboId = " & Product.Id.ToString
        Query = Query & " AND tblFlowerRecipes.TypeId = 15" ' Rose only stems
        ' Total Stems
        Query = Query & ") SELECT SUM(Stems) AS Stems FROM T"

        ' The connection is opened outside the Try, so a failure to connect reaches the caller as
        ' an exception instead of becoming 0.
        Connection.Open()
        Command.CommandText = Query
        Command.Connection = Connection
        Try
            Dim Result As Object
            Result = Command.ExecuteScalar
            ' When neither branch matches any rows, the outer SUM returns NULL, and that becomes 0
            ' stems.
            If Not Result Is Nothing AndAlso Result IsNot System.DBNull.Value Then
                Stems = Convert.ToInt32(Result)
            Else
                Stems = 0
            End If
        Catch
            Stems = 0
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Stems

    End Function

    ''' <summary>
    ''' Totals stems of every flower type for a product, either as an individual recipe (only under
    ''' the FlowerRecipe model) or as the sum of Quantity times Stems over its combo components. It
    ''' runs on a connection it opens and disposes itself.
    ''' </summary>
    Public Function GetStems(Product As ThinProduct) As Integer
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim Query As String
        Dim Stems As Integer

        Dim Dbp As New DBManagerProducts(connectionString)
        Dim ActiveProductModel As ActiveProductModel = Dbp.GetActiveProductModel

        Query = " WITH T AS ("
        'Individual products
        If ActiveProductModel = JalriNo.Enums.ActiveProductModel.FlowerRecipe Then
            Query = Query & "SELECT SUM(tblFlowerRecipes.Stems) AS Stems"
            Query = Query & " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
            Query = Query & " WHERE tblRecipes.RecipeId = " & Product.Id.ToString
            Query = Query & " UNION ALL "
        End If
        ' Combos
        Query = Query & "SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems"
        Query = Query & " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN"
        Query = Query & " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
        Query = Query & " WHERE ComboId = " & Product.Id.ToString
        ' Total Stems
        Query = Query & ") SELECT SUM(Stems) AS Stems FROM T "

        Connection.Open()
        Command.CommandText = Query
        Command.Connection = Connection
        ' Raises the timeout to 900 seconds, far above the SqlCommand default of 30 seconds.
        Command.CommandTimeout = 900
        Try
            Dim Result As Object
            Result = Command.ExecuteScalar
            If Result IsNot Nothing AndAlso Result IsNot System.DBNull.Value Then
                Stems = Convert.ToInt32(Result)
            Else
                Stems = 0
            End If
        Catch
            Stems = 0
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Stems

    End Function

    ''' <summary>
    ''' Builds the same query as the connection-owning overload but runs it on the caller's command,
    ''' so it uses that command's connection and transaction. The connection must already be open.
    ''' The command is not disposed here.
    ''' </summary>
    Public Function GetStems(Product As ThinProduct, Command As SqlCommand) As Integer

        Dim Query As String
        Dim Stems As Integer
        Dim Dbp As New DBManagerProducts(connectionString)
        Dim ActiveProductModel As ActiveProductModel = Dbp.GetActiveProductModel
        Query = "WITH T AS ("
        ' Individual products
        If ActiveProductModel = JalriNo.Enums.ActiveProductModel.FlowerRecipe Then
            Query = Query & "SELECT SUM(tblFlowerRecipes.Stems) AS Stems"
            Query = Query & " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
            Query = Query & " WHERE tblRecipes.RecipeId = " & Product.Id.ToString
            Query = Query & " UNION ALL "
        End If
        ' Combos
        Query = Query & "SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems"
        Query = Query & " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN"
        Query = Query & " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId"
        Query = Query & " WHERE tblComboRecipes.ComboId = " & Product.Id.ToString
        ' Total Stems
        Query = Query & ") SELECT SUM(Stems) AS Stems FROM T "
        ' Overwrites the caller's CommandText and CommandTimeout, so the caller must set its own
        ' text again before reusing the command.
        Command.CommandText = Query
        Command.CommandTimeout = 900
        Try
            Dim Result As Object
            Result = Command.ExecuteScalar
            If Result IsNot Nothing AndAlso Result IsNot System.DBNull.Value Then
                Stems = Convert.ToInt32(Result)
            Else
                Stems = 0
            End If
        Catch
            Stems = 0
        End Try

        Return Stems

    End Function

    ''' <summary>
    ''' Returns True when the order already is multi-store, or when UpdateSaleOrder returns a
    ''' previous order after saving the conversion. Otherwise it returns False.
    ''' </summary>
    Public Function ConvertToMultiStoreOrder(ByVal OrderId As Integer) As Boolean

        Dim DBCustomers As New DBManagerCustomers(Me.ConnString)

        Dim SaleOrder As SaleOrder
        Dim OldSaleOrder As SaleOrder
        Dim SaleOrderLine As SaleOrderLine
        Dim SaleOrderLineStore As ThinSaleOrderLineStore

        Dim StoreOrder As New ThinStoreOrder

        Dim IsMultiStoreOrder As Boolean = False
        Dim StoreAllocationEnabled As Boolean = False
        ' Declared as Object and only converted with CBool at the end, so every path must leave a
        ' Boolean in it.
        Dim Result As Object = False

        IsMultiStoreOrder = Me.IsMultiStoreOrder(OrderId)

        ' Orders that are already flagged are left untouched, so calling this twice has the same
        ' effect as calling it once.
        If IsMultiStoreOrder Then
            Result = True
        Else
            SaleOrder = Me.GetSaleOrder(OrderId, "")

            ' check if customer have enabled StoreAllocation
            StoreAllocationEnabled = DBCustomers.HasStoreAllocationEnabled(SaleOrder.Customer.Id)

            ' A conversion always resets the carrier to -1, marks the order released and
            ' unallocated, and copies the customer's store-allocation setting onto the order.
            SaleOrder.Carrier.Id = -1
            SaleOrder.Released = True
            SaleOrder.Allocated = False
            SaleOrder.StoreAllocationEnabled = StoreAllocationEnabled

            ' Copy Lines' info to Store allocation table
            For Each SaleOrderLine In SaleOrder.Lines
                ' With store allocation on, each line's projected boxes start equal to its ordered
                ' boxes.
                If StoreAllocationEnabled Then
                    SaleOrderLine.BoxesProjected = SaleOrderLine.Boxes
                End If

                ' Each line gets exactly one store row, and the customer itself acts as the store.
                ' For example, a line of 5 boxes at price 10 becomes one store row of 5 boxes at
                ' 10 for the customer's id. LineId is left at -1.
                SaleOrderLineStore = New ThinSaleOrderLineStore
                SaleOrderLineStore.LineId = -1
                SaleOrderLineStore.Boxes = SaleOrderLine.Boxes
                SaleOrderLineStore.Price = SaleOrderLine.Price
                SaleOrderLineStore.StoreId = SaleOrder.Customer.Id

                SaleOrderLine.SaleOrderLineStores.Add(SaleOrderLineStore)
            Next

            ' Create single store Order
            StoreOrder.Id = -1
            ' Adds the one store order for the customer, with the order's due date and creator and
            ' a blank carrier.
            StoreOrder.SaleOrderId = SaleOrder.Id
            StoreOrder.StoreId = SaleOrder.Customer.Id
            StoreOrder.CreatedBy = SaleOrder.CreatedBy
            StoreOrder.DueDate = SaleOrder.DueDate
            StoreOrder.Carrier = New ThinCarrier
            SaleOrder.StoreOrders.Add(StoreOrder)

            ' UpdateSaleOrder persists the order, its line store rows and the store order
            ' together. A Nothing return is read as failure.
            OldSaleOrder = Me.UpdateSaleOrder(SaleOrder)

            If Not OldSaleOrder Is Nothing Then
                Result = True
            Else
                Result = False
            End If
        End If

        Return CBool(Result)

    End Function

    ''' <summary>
    ''' Reads the IsMultiStoreOrder flag for one order. An order id with no row returns False.
    ''' </summary>
    Private Function IsMultiStoreOrder(ByVal OrderId As Integer) As Boolean
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DR As IDataReader
        Dim Query As String = ""
        Dim Result As Boolean = False

        Connection.Open()

        Query = " SELECT IsMultiStoreOrder FROM tblOrders WHERE OrderId = " & OrderId.ToString
        Command.CommandText = Query
        Command.Connection = Connection

        DR = Command.ExecuteReader

        If DR.Read = False Then
            Result = False
        Else
            Result = CBool(DR.Item("IsMultiStoreOrder"))
        End If

        DR.Close()

        Connection.Close()
        Connection.Dispose()
        Command.Dispose()

        Return Result

    End Function

    ''' <summary>
    ''' Counts the distinct store customers on order lines whose order due date lies between the
    ''' start of DueDateFrom and 23:59 of DueDateTo. The time parts of both arguments are ignored,
    ''' and a due date after 23:59:00 on the last day falls outside the range.
    ''' </summary>
    Public Function GetStoresInOrders(DueDateFrom As DateTime, DueDateTo As DateTime, StoreIds As List(Of Integer)) As Integer

        Dim connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim command As New SqlClient.SqlCommand
        Dim query As String

        Dim storeList As String = ""
        ' Worked example: ids 4, 9 and 12 become "4,9,12," and the trim below makes "4,9,12". An
        ' empty list leaves IN (), which the server rejects, so the catch returns 0.
        For Each storeId As Integer In StoreIds
            storeList &= storeId.ToString & ","
        Next
        If storeList.Length > 0 Then
            storeList = storeList.Substring(0, storeList.Length - 1)
        End If

        Dim result As Integer = 0

        query = " SELECT Count(DISTINCT tblOrderLinesAndCustomers.CustomerId) AS Customers "
        query &= " FROM tblOrders INNER JOIN "
        query &= " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN "
        query &= " tblOrderLinesAndCustomers ON tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId "

        query &= " WHERE (tblOrders.DueDate >= '" & DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00') AND (tblOrders.DueDate <= '" & DueDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59') AND "
        query &= " (tblOrderLinesAndCustomers.CustomerId IN (" & storeList & ") "

        query &= ")"


        connection.Open()

        command.CommandText = query
        command.Connection = connection

        Try
            ' Any execution error also returns 0.
            result = CInt(command.ExecuteScalar)
        Catch ex As Exception
            result = 0
        Finally
            connection.Close()

            connection.Dispose()
            command.Dispose()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns True whenever the Invoice column is not NULL. A missing order makes ExecuteScalar
    ''' return Nothing rather than DBNull, so that case also counts as invoiced.
    ''' </summary>
    Private Function HasInvoice(ByVal SaleOrderId As Integer) As Boolean
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Query As String = ""

        Connection.Open()
        Command.Connection = Connection
        Command.CommandType = System.Data.CommandType.Text

        Query = " SELECT Invoice FROM tblOrders WHERE OrderId = " & SaleOrderId.ToString

        Command.CommandText = Query

        Dim Result As Boolean = CBool(IIf(Command.ExecuteScalar Is DBNull.Value, False, True))

        Connection.Close()
        Connection.Dispose()
        Command.Dispose()

        Return Result

    End Function

    ''' <summary>
    ''' Converts the BillOfLading value directly with CBool. A missing order gives Nothing, which
    ''' CBool turns into False. A NULL column value makes CBool throw, and that exception reaches
    ''' the caller.
    ''' </summary>
    Private Function HasBillOfLading(ByVal SaleOrderId As Integer) As Boolean
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Query As String = ""

        Connection.Open()
        Command.Connection = Connection
        Command.CommandType = System.Data.CommandType.Text

        Query = " SELECT BillOfLading FROM tblOrders WHERE OrderId = " & SaleOrderId.ToString

        Command.CommandText = Query

        Dim Result As Boolean = CBool(Command.ExecuteScalar)

        Connection.Close()
        Connection.Dispose()
        Command.Dispose()

        Return Result

    End Function

    ''' <summary>
    ''' Creates the child order when its Id is -1, then moves every given line onto it and records
    ''' the changes. Returns the child id, or -1 if the order is refused or anything fails.
    ''' </summary>
    Public Function SaveChildSaleOrder(ByVal ParentSaleOrderId As Integer, ByVal ChildSaleOrder As SaleOrder) As Integer

        Dim DBSettings As New DBManagerSettings(Me.ConnString)

        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim OrderTransaction As SqlClient.SqlTransaction = Nothing
        Dim Command As New SqlClient.SqlCommand
        Dim Query As String = ""
        Dim Result As Integer = -1

        Dim SaleOrderLine As SaleOrderLine
        Dim ChangesReport As List(Of ModificationReportItem)
        Dim ChangeItem As ModificationReportItem

        Dim Rows As Integer = 0

        ' These checks run on their own connections before the transaction begins, so they see
        ' only committed state.
        Dim ParentHasInvoice As Boolean = HasInvoice(ParentSaleOrderId)
        Dim ChildHasInvoice As Boolean
        Dim ParentHasBillOfLading As Boolean = HasBillOfLading(ParentSaleOrderId)
        Dim ChildHasBillOfLading As Boolean

        ' A child Id of -1 means the child is new. A new child cannot already have an invoice or
        ' bill of lading.
        If ChildSaleOrder.Id <> -1 Then
            ChildHasInvoice = HasInvoice(ChildSaleOrder.Id)
            ChildHasBillOfLading = HasBillOfLading(ChildSaleOrder.Id)
        Else
            ChildHasInvoice = False
            ChildHasBillOfLading = False
        End If

        ' Check if someone has Bill of Lading
        ' And parent Invoice or Child Invoice
        ' in process, so the child order cannot be created.
        If Not (ParentHasInvoice = False AndAlso ChildHasInvoice = False) OrElse (ParentHasBillOfLading) OrElse (ChildHasBillOfLading) Then
            ' Returning -1 here matches the value the Catch returns, so callers see a refusal and
            ' a failure the same way. Example: an invoiced parent alone blocks the call, even with
            ' no bill of lading anywhere.
            Return -1
        End If

        Try
            Dim OrderId As Integer
            Dim InvoiceId As Integer
            Dim OldSaleOrder As SaleOrder
            Connection.Open()
            Command.Connection = Connection
            ' Every write below shares this transaction. GetNextID and GetSaleOrder are called
            ' without it.
            OrderTransaction = Connection.BeginTransaction()
            Command.CommandType = CommandType.Text
            Command.Transaction = OrderTransaction
            ChangesReport = New List(Of ModificationReportItem)

            ' Create Child SaleOrder
            If ChildSaleOrder.Id = -1 Then
                ' Both new ids come from GetNextID on tblOrders, one for OrderId and one for
                ' InvoiceId.
                OrderId = Me.GetNextID("tblOrders", "OrderId")
                InvoiceId = Me.GetNextID("tblOrders", "InvoiceId")
                ' The parent is loaded only so the child can inherit its CompanyId.
                OldSaleOrder = Me.GetSaleOrder(ParentSaleOrderId, "")

                ' The child is inserted with AllowLastTimeChanges and IsMultiStoreOrder both set
                ' to 0, and with StoreAssigned taken from Allocated.
                Query = "INSERT INTO tblOrders (OrderId, InvoiceId, CompanyId, CustomerId, CarrierId"
                Query &= ", DueDate, PONumber, CutoffTime, Comments, DateCreated, CreatedBy, SalesPerson, SaleTypeId, Released, AllowLastTimeChanges, IsMultiStoreOrder, StoreAssigned, FulfillmentDate) VALUES ("
                Query &= OrderId.ToString & ","
                Query &= InvoiceId.ToString & ","
                Query &= OldSaleOrder.CompanyId.ToString & ","
                Query &= ChildSaleOrder.Customer.Id & ","
                Query &= ChildSaleOrder.Carrier.Id.ToString & ","
                Query += DBManagerCommon.FormatSQLString(ChildSaleOrder.DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) + ","
                Query += DBManagerCommon.FormatSQLString(ChildSaleOrder.PONumber) + ","
                Query += DBManagerCommon.FormatSQLString(ChildSaleOrder.CutoffTime) + ","
                Query += DBManagerCommon.FormatSQLString(ChildSaleOrder.Comments) + ","
                Query &= "GETDATE(),"
                Query += DBManagerCommon.FormatSQLString(ChildSaleOrder.CreatedBy) + ", "
                Query += DBManagerCommon.FormatSQLString(ChildSaleOrder.SalesPerson) + ","
                Query &= ChildSaleOrder.SaleTypeId.ToString & ","
                ' VB converts True to -1, so Math.Abs turns the flags into 1 or 0 for the bit
                ' columns.
                Query &= Math.Abs(CInt(ChildSaleOrder.Released)).ToString & ","
                Query &= "0,"
                Query &= "0,"
                Query &= Math.Abs(CInt(ChildSaleOrder.Allocated)).ToString & ","
                ' Uses the given fulfillment date if there is one. Otherwise it uses DueDate minus
                ' the DaysBeforeFulfillmentDate production setting; a setting of 2 gives two days
                ' before the due date.
                If ChildSaleOrder.FulFillmentDate.HasValue Then
                    Query += DBManagerCommon.FormatSQLString(ChildSaleOrder.FulFillmentDate.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) + ")"
                Else
                    Dim DaysBeforeFulfillmentDate As Integer = CInt(DBSettings.GetProductionSettings.Item("DaysBeforeFulfillmentDate"))
                    Query += DBManagerCommon.FormatSQLString(ChildSaleOrder.DueDate.AddDays(DaysBeforeFulfillmentDate * -1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) + ")"
                End If

                Command.CommandText = Query
                Command.ExecuteNonQuery()

                ' The caller's object receives the new id at this point, and keeps it even if a
                ' later step rolls the transaction back.
                ChildSaleOrder.Id = OrderId

                ChangeItem = New ModificationReportItem
                ChangeItem.Id = ChildSaleOrder.Id
                ChangeItem.FieldName = "Order Created [Parent Order: " & ParentSaleOrderId.ToString & "]"
                ChangeItem.CreatedBy = "-"
                ChangeItem.OldValue = "-"
                ChangeItem.NewValue = "-"
                ChangesReport.Add(ChangeItem)
            End If


            ' Each line is reassigned to the child by LineId. The previous OrderId is read first
            ' so the report can show the old value.
            For Each SaleOrderLine In ChildSaleOrder.Lines
                ' Update ChildSaleOrder LineId
                Query = "SELECT OrderId " & _
                        " FROM tblOrderLines WHERE LineId = " & SaleOrderLine.Id.ToString
                Command.CommandText = Query
                ' A LineId with no row gives Nothing, which CInt turns into 0.
                Dim OldOrderId As Integer = CInt(Command.ExecuteScalar)

                Query = " UPDATE tblOrderLines SET "
                Query &= " OrderId = " & ChildSaleOrder.Id.ToString
                Query &= " WHERE LineId = " & SaleOrderLine.Id.ToString

                Command.CommandText = Query
                Command.ExecuteNonQuery()

                ChangeItem = New ModificationReportItem
                ChangeItem.Id = ChildSaleOrder.Id
                ChangeItem.FieldName = "Product Line Transferred [Product Line Id: " & SaleOrderLine.Id.ToString & "]"
                ChangeItem.CreatedBy = "-"
                ChangeItem.OldValue = OldOrderId.ToString
                ChangeItem.NewValue = ChildSaleOrder.Id.ToString
                ChangesReport.Add(ChangeItem)

                ' Update ParentOrderId to keep track of Replacement
                If SaleOrderLine.OrderId <> ChildSaleOrder.Id Then  ' if the order id in the recover line is the same as the order of the line don't update the parent order
                    Query = "SELECT ParentOrderId " & _
                            " FROM tblOrderLines WHERE LineId = " & SaleOrderLine.Id.ToString
                    Command.CommandText = Query
                    Dim ParentOrderId As Integer
                    Try
                        ' A NULL ParentOrderId makes CInt throw, so -1 stands for NULL and is
                        ' reported as "NULL".
                        ParentOrderId = CInt(Command.ExecuteScalar)
                    Catch ex As Exception
                        ParentOrderId = -1
                    End Try


                    Query = " UPDATE tblOrderLines SET "
                    Query &= " ParentOrderId = " & SaleOrderLine.OrderId.ToString
                    Query &= " WHERE LineId = " & SaleOrderLine.Id.ToString
                    ' Skips the update when ParentOrderId already equals the child id. Only one
                    ' affected row counts as a change worth reporting.
                    Query &= " AND (ParentOrderId IS NULL OR "
                    Query &= " ParentOrderId <> " & ChildSaleOrder.Id.ToString & ")"

                    Command.CommandText = Query
                    Rows = Command.ExecuteNonQuery()

                    If Rows = 1 Then ' The update happened
                        ChangeItem = New ModificationReportItem
                        ChangeItem.Id = ChildSaleOrder.Id
                        ChangeItem.FieldName = "Line Order Id Changed [Product LineId: " & SaleOrderLine.Id.ToString & "]"
                        ChangeItem.CreatedBy = "-"
                        ChangeItem.OldValue = CStr(IIf(ParentOrderId <> -1, ParentOrderId.ToString, "NULL"))
                        ChangeItem.NewValue = SaleOrderLine.OrderId.ToString
                        ChangesReport.Add(ChangeItem)
                    End If

                End If
            Next

            ' The report is written inside the same transaction, so a rollback discards it along
            ' with the order changes.
            Me.SaveModificationReportItems(ChildSaleOrder.Id, ChangesReport, Connection, OrderTransaction)

            OrderTransaction.Commit()

            ' Return
            Result = ChildSaleOrder.Id

        Catch ex As Exception
            ' Any failure undoes the insert and every line move. Note that ChildSaleOrder.Id may
            ' still hold the id that was assigned.
            If OrderTransaction IsNot Nothing Then
                OrderTransaction.Rollback()
            End If
            Result = -1
        Finally
            Command.Dispose()
            If OrderTransaction IsNot Nothing Then
                OrderTransaction.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
        End Try

        Return Result

    End Function

#End Region

End Class
