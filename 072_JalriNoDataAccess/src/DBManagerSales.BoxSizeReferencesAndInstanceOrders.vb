Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports System.Data
Imports JalriNo.Enums
Imports JalriNo.General.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports GalviNor.Win.Account.DataAccess
Imports System.Linq
Imports GalviNor.Core.Classes
Imports GalviNor.Core.Payment
Imports GalviNor.Core
Imports JalriNo
Imports JalriNo.Tools
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Infra.ServiceBus
Imports GalviNor.Core.Email
Imports System.Web.Configuration
Imports Newtonsoft.Json

Partial Public Class DBManagerSales : Inherits DBManagerCommon

    Protected TVConnectionString As String

    ''' <summary>
    ''' Create a product with the new size of the box with the new pack and quantity for each BC.
    ''' </summary>
    ''' <param name="ParentRecipeId">Parent Recipe Id</param>
    ''' <param name="RecipeId">Product Id to substitute</param>
    ''' <param name="SORLineId">Sale Order line id to substitute</param>
    ''' <param name="BoxSize">New box size Code</param>
    ''' <returns>Product with the new size of the box and updated pack and quantities</returns>
    ''' <remarks>Preserves the original box and packs of the products</remarks>
    Public Function ChangeBoxSizeOfSORProduct(ParentRecipeId As Integer,
                                                 RecipeId As Integer,
                                                 SORLineId As Integer,
                                                 BoxSize As String,
                                                 Comments As String,
                                                 UserName As String) As Product
        Dim oProduct As Product = New Product()
        Dim oComboBoxSizes As New DataTable()
        Dim xPack As Integer
        Dim oDBMProduct As New JalriNo.Products.DataAccess.DBManagerProducts(connectionString)
        Dim oDBMUser As New DBManagerUsers(connectionString, "")
        Dim oDBMHardgoods As New JalriNo.Hardgoods.DataAccess.DBManagerHardgoods(connectionString)

        ' Get all possible sizes for the Combo
        oComboBoxSizes = oDBMProduct.GetComboRecipeBoxSizesDataTable(ParentRecipeId)

        ' 1. Check if the box size belong to Combo Box Sizes.
        Dim oRows As DataRow() = oComboBoxSizes.Select("BoxSizeCode = '" & BoxSize & "'")
        ' BoxSize must be one of the combo's sizes. Otherwise the Else branch throws before the
        ' product is loaded or saved.
        Dim count As Integer = oRows.Count
        If count > 0 Then
            ' 2. Get the Product
            oProduct = oDBMProduct.GetProduct(RecipeId)

            ' 3. The sell unit in the product shouldn't change.
            If oComboBoxSizes.Rows(0)("PackUnit") = oProduct.DefaultPackUnit Then
                ' 4. The number of decendants stays the same; the bunches per box are updated.
                For Each item As ThinRecipeComponent In oProduct.RecipeComponents

                    Dim bunchesPerBox As Integer

                    Try
                        ' When no row matches this BoxSize and SequenceNumber, indexing the empty
                        ' Select result throws. A DBNull BunchesPerBox throws as well. The Catch
                        ' then takes the component's current Quantity, which still goes through
                        ' the bundle division below.
                        bunchesPerBox = System.Convert.ToInt32(oComboBoxSizes.Select("BoxSizeCode = '" & BoxSize & "' AND SequenceNumber = " & item.SequenceNumber & "")(0)("BunchesPerBox"))
                    Catch ex As Exception
                        bunchesPerBox = item.Quantity   ' 5. If the descendant is not a combo then the bunches per box are respected.
                    End Try
                    ' I have to divide the bunchs per box betwen the quantity of products, I have the bunchs for a unid of 100
                    ' In a box to arrange the value is for example 6X 100, but if I have to arrage only 10 only neet to put 6 boxes
                    ' I will run the same logic from the products detail
                    If oProduct.DefaultPackUnit = Enums.DefaultPackUnit.ProductBundle Then
                        If item.Recipe.Quantity > 0 Then
                            ' Integer / Integer gives a Double, and assigning it back rounds to
                            ' the nearest whole number, with halves going to even. So 6 / 4 = 1.5
                            ' becomes 2, 5 / 2 = 2.5 becomes 2, and 7 / 10 = 0.7 becomes 1.
                            bunchesPerBox = bunchesPerBox / item.Recipe.Quantity
                        Else
                            ' A zero or negative recipe quantity gives no bunches instead of
                            ' dividing by it.
                            bunchesPerBox = 0
                        End If

                    End If
                    item.Quantity = bunchesPerBox
                    ' For example, components with recipe quantity and bunches (10, 2) and (5, 3)
                    ' give xPack = 10*2 + 5*3 = 35. That value ends up in Quantity, while Pack
                    ' gets the plain bunch total, 2 + 3 = 5.
                    xPack += (item.Recipe.Quantity * item.Quantity)   ' Used to set the pack.
                Next
                ' 9. The quantity and pack are updated. Since in a combo the quantity is 1 the Pack = TotalBunches.
                oProduct.Box.BoxCode = BoxSize
                oProduct.Pack = oProduct.RecipeComponents.Sum(Function(item) item.Quantity)
                oProduct.Quantity = xPack
                oProduct.ModifiedBy = UserName
                ' The whole Box is reloaded from the catalog for BoxSize. ChangeBoxSizeOfProduct
                ' keeps the loaded Box object and changes only its code.
                oProduct.Box = oDBMHardgoods.GetBox(BoxSize)
                ' oProduct is replaced by what SubstituteSORLine returns, and that is what the
                ' caller receives.
                oProduct = SubstituteSORLine(oProduct, SORLineId, Comments)          ' 10. The product is saved (Like a recipe change) as a version
            Else
                Throw New Exception("Catalog product has a different sell unit now. Box pack cannot be inherited.")
            End If


        Else
            Throw New Exception("Box size " & BoxSize & " not defined for current Product.")
        End If

        Return oProduct
    End Function

    Public Function ChangeBoxSizeOfProduct(ParentRecipeId As Integer,
                                                 RecipeId As Integer,
                                                 LineId As Integer,
                                                 BoxSize As String,
                                                 Comments As String,
                                                 UserName As String, ByVal Command As SqlClient.SqlCommand) As Product
        Dim oProduct As Product = New Product()
        Dim oComboBoxSizes As New DataTable()
        Dim xPack As Integer
        Dim oDBMProduct As New JalriNo.Products.DataAccess.DBManagerProducts(connectionString)
        Dim oDBMUser As New DBManagerUsers(connectionString, "")

        ' Get all possible sizes for the Combo
        oComboBoxSizes = oDBMProduct.GetComboRecipeBoxSizesDataTable(ParentRecipeId)

        ' 1. Check if the box size belong to Combo Box Sizes.
        Dim oRows As DataRow() = oComboBoxSizes.Select("BoxSizeCode = '" & BoxSize & "'")
        Dim count As Integer = oRows.Count
        If count > 0 Then
            ' 2. Get the Product
            oProduct = oDBMProduct.GetProduct(RecipeId)

            ' 3. The sell unit in the product shouldn't change.
            If oComboBoxSizes.Rows(0)("PackUnit") = oProduct.DefaultPackUnit Then
                ' 4. The number of decendants stays the same; the bunches per box are updated.
                For Each item As ThinRecipeComponent In oProduct.RecipeComponents
                    Try
                        Dim bunchesPerBox As Integer = System.Convert.ToInt32(oComboBoxSizes.Select("BoxSizeCode = '" & BoxSize & "' AND SequenceNumber = " & item.SequenceNumber & "")(0)("BunchesPerBox"))
                        ' I have to divide the bunchs per box betwen the quantity of products, I have the bunchs for a unid of 100
                        ' In a box to arrange the value is for example 6X 100, but if I have to arrage only 10 only neet to put 6 boxes
                        ' I will run the same logic from the products detail
                        If oProduct.DefaultPackUnit = Enums.DefaultPackUnit.ProductBundle Then
                            If item.Recipe.Quantity > 0 Then
                                bunchesPerBox = bunchesPerBox / item.Recipe.Quantity
                            Else
                                bunchesPerBox = 0
                            End If
                        End If
                        item.Quantity = bunchesPerBox
                        xPack += (item.Recipe.Quantity * item.Quantity)   ' Used to set the pack.
                    Catch ex As Exception
                    End Try
                Next
                ' 9. The quantity and pack are updated. Since in a combo the quantity is 1 the Pack = TotalBunches.
                oProduct.Box.BoxCode = BoxSize
                oProduct.Pack = oProduct.RecipeComponents.Sum(Function(item) item.Quantity)
                oProduct.Quantity = xPack
                oProduct.ModifiedBy = UserName
                ' The save goes through the caller's Command, so it shares that command's
                ' connection and any transaction on it. This method neither opens nor closes a
                ' connection.
                oProduct = SubstituteSaleOrderLine(oProduct, LineId, Comments, Command)          ' 10. The product is saved (Like a recipe change) as a version
            Else
                Throw New Exception("Catalog product has a different sell unit now. Box pack cannot be inherited.")
            End If

        Else
            Throw New Exception("Box size " & BoxSize & " not defined for current Product.")
        End If

        Return oProduct
    End Function

    Public Sub DeleteOrderLine(OrderLineId As Integer)
        Dim sqlSelect As String
        Dim oConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand
        Dim DBMSetting As New DBManagerSettings(ConnString)
        Dim drSetting As DataRow

        drSetting = DBMSetting.GetGeneralSettings()

        oConnection.Open()
        oSqlCommand.Connection = oConnection
        Dim oTrans As SqlClient.SqlTransaction
        oTrans = oConnection.BeginTransaction()
        oSqlCommand.Transaction = oTrans

        Try
            ' Only CompanyTypeId 1 deletes. Any other value throws, and the Catch rolls the
            ' transaction back.
            If CInt(drSetting("CompanyTypeId")) = CompanyType.Comercializadora Then ' Morph
                'delete the box to pack that are created by multistore
                sqlSelect = "IF(EXISTS(SELECT * FROM tblOrderLinesBoxes WHERE lineid = " + OrderLineId.ToString + "))"
                sqlSelect = sqlSelect + " BEGIN DELETE FROM tblOrderLinesBoxes WHERE lineid = " + OrderLineId.ToString + " END "
                sqlSelect = sqlSelect + "DELETE FROM tblOrderLines WHERE LineId = " + OrderLineId.ToString
                oSqlCommand.CommandText = sqlSelect
                oSqlCommand.ExecuteNonQuery()
                oTrans.Commit()
            Else
                Throw New Exception("An exception has occurred.")
            End If

        Catch exception As Exception
            oTrans.Rollback()
            Throw exception
        Finally
            oConnection.Close()
            oSqlCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Get the next Order reference and update the value in the Database
    ''' </summary>
    ''' <param name="OrderId">Order Id to be updated</param>
    ''' <returns>The new Order Reference </returns>
    Public Function SetOrderReference(ByVal OrderId As Integer) As String

        ' The next reference is computed on its own connection before this update. The update then
        ' writes it to the order and to the sales settings in one batch.
        Dim nextOrderRef As Object = GetNextOrderReference()
        Dim SQLUpdate As String

        Dim oConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand

        oConnection.Open()
        oSqlCommand.Connection = oConnection
        Try
            SQLUpdate = "UPDATE tblOrders SET OrderReference = @OrderReference WHERE OrderId = " + OrderId.ToString + " "
            SQLUpdate = SQLUpdate + " " + "UPDATE [Settings.Sales] SET CurrentOrderReference =  @OrderReference"
            oSqlCommand.CommandText = SQLUpdate
            ' For company types other than 1, GetNextOrderReference returns a blank value, and
            ' that blank is stored on the order and as the current reference.
            oSqlCommand.Parameters.AddWithValue("@OrderReference", If(CStr(nextOrderRef), ""))
            oSqlCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            oConnection.Close()
            oSqlCommand.Dispose()
            oConnection.Dispose()
        End Try

        Return CStr(nextOrderRef)

    End Function

    ''' <summary>
    ''' Get the next move valid for the specific company creating an incremental order from the current one
    ''' </summary>
    ''' <returns>the next order reference</returns>
    Public Function GetNextOrderReference() As String
        Dim DBMSetting As New DBManagerSettings(ConnString)
        Dim CurrentOrderReference = ""
        Dim CompanyType = CInt(DBMSetting.GetGeneralSettings()("CompanyTypeId"))
        Dim Commorph As Integer = 1
        ' Only CompanyTypeId 1 gets a reference. Every other type returns a blank one and no query
        ' runs.
        If CompanyType = Commorph Then
            Dim Sql As String
            Dim oSqlCommand As New SqlClient.SqlCommand    ' Helper command to get the NextId.
            Dim oConnection As New SqlClient.SqlConnection

            oConnection.ConnectionString = connectionString

            Dim LastOrderReference As String = CStr(DBMSetting.GetSalesSettings()("CurrentOrderReference"))

            Try
                oConnection.Open()
                oSqlCommand.Connection = oConnection

                ' A scalar SQL function cannot write data, so nothing is saved here. Calling this
                ' twice without SetOrderReference in between gives the same value.
                Sql = "SELECT dbo.[GetNextOrderReference] (@CurrentOrderReference)"
                ' A missing current reference is sent as a blank string.
                oSqlCommand.Parameters.Add("@CurrentOrderReference", SqlDbType.VarChar).Value = If(LastOrderReference, "")

                oSqlCommand.CommandText = Sql
                CurrentOrderReference = CStr(oSqlCommand.ExecuteScalar)
            Catch ex As Exception
                Throw ex
            Finally
                oConnection.Close()
                oConnection.Dispose()
                oSqlCommand.Dispose()
            End Try

        End If

        Return CurrentOrderReference

    End Function


    ''' <summary>
    ''' This method is used to save the Order Facility change in a single query
    ''' It improves the performance instead of to save each line adding a loop
    ''' It saves only the facility change
    ''' </summary>
    ''' <param name="OrderId">OrderId affected</param>
    ''' <param name="OldFacility">Current Facility Default in the customer</param>
    ''' <param name="NewFacility">Selected facility from the list</param>
    Public Function SaveOrderlinesFacilityChanges(ByVal OrderId As Integer, ByVal OldFacility As String, ByVal NewFacility As String)
        'Changes the Facilities of the lines that have been selected, and equals to the prevoius/current order's facility
        Dim oCommand As New SqlClient.SqlCommand()
        oCommand.Connection = New SqlClient.SqlConnection(ConnString)
        oCommand.CommandType = System.Data.CommandType.StoredProcedure
        ' The stored procedure updates all lines in one call. The Function has no Return, so
        ' callers always get Nothing.
        oCommand.CommandText = "SaveOrderlinesFacilityChanges"
        oCommand.Parameters.AddWithValue("@OrderId", OrderId)
        oCommand.Parameters.AddWithValue("@OldFacility", OldFacility)
        oCommand.Parameters.AddWithValue("@NewFacility", NewFacility)
        Try
            oCommand.Connection.Open()
            oCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is closed whether or not the procedure fails.
            CloseConnection(oCommand.Connection)
            CloseCommand(oCommand)
        End Try
    End Function

    ''' <summary>
    ''' Create a instace copy for the Order Id selected, for the dues ate list
    ''' </summary>
    Public Function CreateInstanceOrders(sOrderId As String, sDueDates As String, CreatedBy As String) As String
        Dim DBMSalesTV As DBManagerSales = New DBManagerSales(ConnString, TVConnectionString)
        Dim DBMCustomer As DBManagerCustomers = New DBManagerCustomers(ConnString)
        Dim DBMProducts = New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)
        Dim DBMSetting As DBManagerSettings = New DBManagerSettings(ConnString)
        Dim oSaleOrder As JalriNo.BusinessEntities.SaleOrder
        Dim drSaleSetting As DataRow
        Dim NewInstanceOrderId As Integer
        Dim DueDates As List(Of String)
        Dim Dates As List(Of DateTime)
        Dim isMultiStores As Boolean
        Dim strResponseOk As String
        Dim strResponseError As String

        'Order to make a copy
        NewInstanceOrderId = System.Convert.ToInt32(sOrderId)

        ' Get the dates to creste the instances
        DueDates = sDueDates.Split(","c).ToList
        Dates = New List(Of DateTime)
        ' Each entry is parsed with the current culture. An empty sDueDates yields one blank
        ' entry. A bad entry throws here, before any copy is made, since this loop is outside the
        ' per-date Try.
        For Each dueDate In DueDates
            Dates.Add(System.Convert.ToDateTime(dueDate))
        Next

        drSaleSetting = DBMSetting.GetGeneralSettings()

        ' CompanyTypeId 0 makes copies, 1 gets a fixed message, and any other value returns
        ' Nothing.
        If CInt(drSaleSetting("CompanyTypeId")) = CompanyType.Bouquetera Then ' Commorph
            oSaleOrder = DBMSalesTV.GetSaleOrder(NewInstanceOrderId, "")
            isMultiStores = DBMSalesTV.GetIsMultiStoreOrder(NewInstanceOrderId)
            If oSaleOrder Is Nothing Then
                ' The Function returns String, so False comes back as the text "False", not as one
                ' of the "|"-separated messages.
                Return False
            End If

            Dim drCustomerSettings = DBMCustomer.GetCustomerSettings(oSaleOrder.Customer.Id)

            Dim CustomerDueDateCalculationDays As Integer = If(drCustomerSettings.Rows.Count > 0, System.Convert.ToInt32(drCustomerSettings.Rows(0)("DueDateCalculationDays")), 0)
            ' Cannot create a copy if exist instace, in the multistore flag
            If Not isMultiStores Then
                For Each date01 In Dates
                    Try
                        ' Delivery is moved back by the customer's DueDateCalculationDays. A due
                        ' date of the 10th with 2 days gives delivery on the 8th. With no settings
                        ' row the days are 0 and both dates are the same.
                        Dim xDeliveryDate = date01.AddDays(-CustomerDueDateCalculationDays)  ' Calculates the DeliveryDate according to the customer settings
                        ' This matches both the source order itself and any earlier copy
                        ' (RelatedOrderId) with the same due and delivery dates. A date equal to
                        ' the source's own dates is therefore refused too.
                        Dim xExistorder = ExistOrderInstance(date01, xDeliveryDate, NewInstanceOrderId)

                        If Not xExistorder.HasValue Then
                            ' Cleans the info for the object copy
                            For Each oLine In oSaleOrder.Lines
                                Dim oProduct = New List(Of System.Dynamic.ExpandoObject)
                                Dim item As Object = New System.Dynamic.ExpandoObject
                                item.ProductId = IIf(oLine.OriginalRecipeId <> -1, oLine.OriginalRecipeId, oLine.Product.Id)
                                item.BoxCode = oLine.BoxCode

                                oProduct.Add(item)
                                ' One single-entry list is sent per line. oPrdList(0) throws if
                                ' nothing comes back, and the per-date Catch turns that into an
                                ' error message for that date.
                                Dim oPrdList = DBMProducts.GetProductInstancesWithBoxSize(oProduct, oSaleOrder.CreatedBy)
                                RegisterEvent("Creating product Instance", "Product Instance has been created succesfully", EventLogType.Information, "ComboId: " + oPrdList(0).Id.ToString(), "tblCombos")
                                oLine.Id = -1
                                oLine.Product.Id = oPrdList(0).Id
                                oLine.Product.LifeCycle = ProductLifeCycle.CurrentConfiguration
                                oLine.CreatedBy = CreatedBy
                            Next
                            oSaleOrder.Id = -1
                            oSaleOrder.DueDate = date01.Date
                            oSaleOrder.DeliveryDate = xDeliveryDate.Date
                            oSaleOrder.FulFillmentDate = date01.Date
                            oSaleOrder.RelatedOrderId = NewInstanceOrderId
                            oSaleOrder.CreatedBy = CreatedBy
                            For i As Integer = 0 To oSaleOrder.Lines.Count() - 1
                                ' The CType throws for a line that is not a ThinSaleOrderLine, and
                                ' the per-date Catch records it.
                                CType(oSaleOrder.Lines(i), ThinSaleOrderLine).UPCBox.PullDate = String.Empty
                            Next
                            oSaleOrder = DBMSalesTV.SaveSaleOrderFixed(oSaleOrder)

                            RegisterEvent("Creating Order Instance", "Order Instance has been created succesfully at the dueDate : " + oSaleOrder.DueDate.Date.ToString() + " and DelivertDate: " + oSaleOrder.DeliveryDate.Date.ToString(), EventLogType.Information, "Order: " + oSaleOrder.Id.ToString, "tblOrders")
                            strResponseOk = strResponseOk + "," + oSaleOrder.Id.ToString()
                        Else
                            RegisterEvent("Creating Order Instance", "Exist an Instance for order, with OrderId : " + NewInstanceOrderId.ToString() + " at the dueDate : " + date01.Date.ToShortDateString() + " and DelivertDate: " + xDeliveryDate.Date.ToLongDateString(), EventLogType.Error, "Order: " + NewInstanceOrderId.ToString, "tblOrders")
                            strResponseError = strResponseError + "|Error, The Order " + NewInstanceOrderId.ToString() + " already exists for the selected date " + date01.Date.ToShortDateString() + ", please select another date to copy the order."
                        End If
                    Catch ex As Exception
                        RegisterEvent("Creating Order Instance", "Fatal Error: " + ex.Message, EventLogType.Error, "Order : " + NewInstanceOrderId.ToString, "tblOrders")
                        strResponseError = strResponseError + "|Error, Exception Occured : " + ex.Message
                    End Try
                Next
            Else
                RegisterEvent("Creating Order Instance", "Cannot copy for a Multi-store Order, with OrderId : " + NewInstanceOrderId.ToString() + " at the dueDate : ", EventLogType.Error, "Order: " + NewInstanceOrderId.ToString, "tblOrders")
                strResponseError = strResponseError + "|Error, The Order " + NewInstanceOrderId.ToString() + " Cannot create a copy because is a multi-store order, please select another Order to copy."
            End If

        ElseIf CInt(drSaleSetting("CompanyTypeId")) = CompanyType.Comercializadora Then 'Morph: No operation for Morph
            strResponseError = "This action is not available"
        End If

        If Not String.IsNullOrEmpty(strResponseOk) Then
            strResponseOk = strResponseOk.Substring(1, strResponseOk.Length - 1)
            strResponseError = strResponseError + "|Ok, Copy created successfully for order " + NewInstanceOrderId.ToString() + ". The new orders are : " + strResponseOk
        End If

        ' Each message starts with "|", so a non-empty result begins with "|" except for the Morph
        ' message. The success summary is appended to this same string.
        Return strResponseError
    End Function

    ''' <summary>
    ''' Register the Event Log Item 
    ''' </summary>
    ''' <param name="SourceMessage">Short description</param>
    ''' <param name="Message">Complete Message</param>
    ''' <param name="Type">Warning, information, Error</param>
    ''' <param name="value">Related Value for the Entity, Ex.: Order: 123</param>
    ''' <param name="entity">Related Entity Ex.: tblOrders</param>
    Private Sub RegisterEvent(SourceMessage As String, Message As String, Type As EventLogType, value As String, entity As String)
        Dim DBMCommon As New DBManagerCommon(ConnString)
        Dim xEventLogItem As New EventLogItem
        Dim EventLog As String = "RegularOrderInstance"
        xEventLogItem.EventType = Type
        xEventLogItem.LogDateTime = DateTime.Now
        ' User and Category are always "RegularOrderInstance", not the CreatedBy passed to
        ' CreateInstanceOrders.
        xEventLogItem.User = "RegularOrderInstance"
        xEventLogItem.Category = "RegularOrderInstance"
        ' A blank value or entity leaves that property unset.
        If Not String.IsNullOrEmpty(value) Then
            xEventLogItem.Value = value
        End If
        If Not String.IsNullOrEmpty(entity) Then
            xEventLogItem.Entity = entity
        End If
        xEventLogItem.Source = SourceMessage
        xEventLogItem.Message = Message
        DBMCommon.SaveEventLogItem(EventLog, xEventLogItem)
    End Sub

    ''' <summary>
    ''' Verify if the order instance already exists, in that case avoid duplicated
    ''' </summary>
    ''' <param name="DueDate">Related due date for current order Id</param>
    ''' <param name="DeliveryDate"> Related delivery date for current order Id</param>
    ''' <param name="OrderId">OrderId to verify</param>
    ''' <returns>return if exists the instance of current order on certain date</returns>
    Public Function ExistOrderInstance(DueDate As Date, DeliveryDate As Date, OrderId As Integer) As Integer?
        Dim Sql = " SELECT OrderId FROM tblOrders WHERE DueDate = @DueDate "
        Sql &= " AND deliveryDate = @DeliveryDate "
        Sql &= " AND ((RelatedOrderId = @OrderId) OR (OrderId = @OrderId)) "
        Dim Val As Integer?
        Dim oConnection As New SqlClient.SqlConnection(ConnString)
        Dim oSqlCommand As New SqlClient.SqlCommand


        oConnection.Open()
        oSqlCommand.Connection = oConnection
        oSqlCommand.CommandText = Sql
        ' Only the date parts are sent, so the time of day on the inputs never affects the match.
        oSqlCommand.Parameters.AddWithValue("@DueDate", DueDate.Date)
        oSqlCommand.Parameters.AddWithValue("@DeliveryDate", DeliveryDate.Date)
        oSqlCommand.Parameters.AddWithValue("@OrderId", OrderId)
        Try
            ' ExecuteScalar gives Nothing when no row matches, which leaves Val empty. With
            ' several matches, the first OrderId is returned.
            Val = oSqlCommand.ExecuteScalar
        Catch ex As Exception
            Throw ex
        Finally
            oConnection.Close()
            oConnection.Dispose()
            oSqlCommand.Dispose()
        End Try
        Return Val
    End Function

End Class
