Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports GalviNor.Core.Runtime

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "Sale Orders"



#Region "Helper"

    ''' <summary>
    ''' Builds one SaleOrder per header row. The data set is read by table position: 1 holds
    ''' customer group variance days, 2 order lines, 3 line details, 4 line store splits, 5
    ''' sublines, 6 line vendors, 7 line boxes, 8 farm comments, 9 products and 13 store orders.
    ''' Child rows are joined to their parent in memory by key columns. Each table must carry
    ''' the key columns its filter reads, or the row indexer throws.
    ''' </summary>
    Private Function CastDataRowsToSaleOrders(dataRows As IEnumerable(Of DataRow), dsSaleOrder As DataSet, DBManagerProducts As DBManagerProducts) As List(Of SaleOrder)
        ' Command is declared outside the projection, so the lambda shares this one variable
        ' across all orders and lines. Each category lookup below assigns a new command to it and
        ' disposes that command before the next line is read.
        Dim Command As SqlClient.SqlCommand
        ' ToList at the end runs the whole projection before returning. Every per-order and
        ' per-line database call below therefore happens inside this method, not later when
        ' the list is read. That covers totals, status, products, category child counts and
        ' invoice integration numbers.
        Return dataRows.Select(
           Function(q)
               ' The projection runs once per header row in input order, so the returned list
               ' lines up one to one with dataRows, and an empty input gives an empty list. Each
               ' row starts from new objects, so nothing carries over between orders.
               Dim thinSaleOrder As New ThinSaleOrder()
               Dim thicSaleOrder As New SaleOrder()
               ' CInt of DBNull throws, so CompanyId and OrderId must be filled on every header
               ' row. These two values are the keys that lines, store splits, sublines and store
               ' orders are joined on below.
               thinSaleOrder.CompanyId = CInt(q("CompanyId"))
               thinSaleOrder.Id = CInt(q("OrderId"))
               thinSaleOrder.InvoiceId = DBManagerCommon.Cast(q("InvoiceId"), TypeCode.Int32, False)
               thinSaleOrder.Invoice = DBManagerCommon.Cast(q("Invoice"), TypeCode.Int32, False)
               ' CDate of DBNull throws, so every header row needs a DueDate. DateCreated further
               ' down follows the same rule.
               thinSaleOrder.DueDate = CDate(q("DueDate"))
               thinSaleOrder.CreatedBy = DBManagerCommon.Cast(q("CreatedBy"), TypeCode.String, False).Trim()
               ' The StoreAssigned column feeds the Allocated flag. The column and property names
               ' differ, so search by both when tracing this value.
               thinSaleOrder.Allocated = CBool(DBManagerCommon.Cast(q("StoreAssigned"), TypeCode.Boolean, False))
               thinSaleOrder.Released = CBool(DBManagerCommon.Cast(q("Released"), TypeCode.Boolean, False))
               ' Single quotes are stripped before trimming, so "'17:00' " becomes "17:00".
               ' CStr of a null column throws, so CutoffTime must be set.
               thinSaleOrder.CutoffTime = CStr(q("CutoffTime")).Replace("'", "").Trim()
               thinSaleOrder.Comments = DBManagerCommon.Cast(q("Comments"), TypeCode.String, False).Trim()
               thinSaleOrder.PONumber = DBManagerCommon.Cast(q("PONumber"), TypeCode.String, False).Trim()
               thinSaleOrder.Customer = New ThinCustomer()
               ' Customer.Id is read from the same CustomerId column as thinSaleOrder.CustomerId
               ' further down. Here it goes through FormatLoadEntitieInteger, not the explicit
               ' DBNull check that gives 0.
               thinSaleOrder.Customer.Id = FormatLoadEntitieInteger(q("CustomerId"))
               thinSaleOrder.Customer.Alias = FormatLoadEntitieString(q("Alias"))
               thinSaleOrder.Customer.AccountNumber = FormatLoadEntitieString(q("CustomerAccountNumber"))
               ' Both group id columns are tried in turn because a missing column makes the
               ' row indexer throw. The exception is swallowed and the earlier value stays.
               ' When GroupId exists it wins over CustomerGroupId, since it is read second.
               Try
                   thinSaleOrder.Customer.CustomerGroupId = FormatLoadEntitieInteger(q("CustomerGroupId"))
               Catch ex As Exception

               End Try
               Try
                   thinSaleOrder.Customer.CustomerGroupId = FormatLoadEntitieInteger(q("GroupId"))
               Catch ex As Exception

               End Try
               ' TransitTime1 and TransitTime2 are copied as read. This method applies no
               ' combination or default to them.
               thinSaleOrder.Customer.Name = FormatLoadEntitieString(q("CustomerName"))
               thinSaleOrder.Customer.TransitTime1 = FormatLoadEntitieInteger(q("TransitTime1"))
               thinSaleOrder.Customer.TransitTime2 = FormatLoadEntitieInteger(q("TransitTime2"))

               thinSaleOrder.Customer.CustomerGroup = New ThinCustomerGroup()
               ' Unlike the guarded reads above, this read of GroupId has no Try around it. The
               ' header table must therefore contain a GroupId column for any order to load.
               thinSaleOrder.Customer.CustomerGroup.Id = FormatLoadEntitieInteger(q("GroupId"))
               thinSaleOrder.Customer.CustomerGroup.Name = FormatLoadEntitieString(q("CustomerGroupName"))
               thinSaleOrder.Customer.CustomerGroup.PullDateType = FormatLoadEntitieInteger(q("PullDateType"))
               thinSaleOrder.Customer.CustomerGroup.PullDateTitle = FormatLoadEntitieString(q("PullDateTitle"))
               thinSaleOrder.Customer.CustomerGroup.PullDateFormat = FormatLoadEntitieString(q("PullDateFormat"))
               ' Each order gets a new list, so two orders in the same group each hold their own
               ' copy of the variance days rather than sharing one list.
               thinSaleOrder.Customer.CustomerGroup.VarianceDays = New List(Of Integer)
               ' Variance days come from table 1 for this group, added in that table's row
               ' order. CType of a null GroupId to Integer throws, so GroupId must be filled
               ' on every header row.
               For Each dr In (From CustomerGroupVariance In dsSaleOrder.Tables(1)
                               Where (
                                         CType(CustomerGroupVariance("CustomerGroupId"), Integer) = CType(q("GroupId"), Integer)))
                   ' Every matching row adds one entry, so duplicate VarianceTime values are kept
                   ' as duplicates. A group with no rows in table 1 leaves the list empty rather
                   ' than Nothing.
                   thinSaleOrder.Customer.CustomerGroup.VarianceDays.Add(FormatLoadEntitieInteger(dr("VarianceTime")))
               Next
               thinSaleOrder.Customer.CustomerGroup.AccountNumber = FormatLoadEntitieString(q("CustomerGroupAccountNumber"))
               ' The stored number is cast straight to the enum; a null column throws.
               thinSaleOrder.Customer.CustomerGroup.ProductGettingMode = CType(q("ProductGettingMode"), ProductGettingMode)
               thinSaleOrder.Customer.CustomerGroup.AllocationManagerId = DBManagerCommon.Cast(q("AllocationManagerId"), TypeCode.Int32, True)

               ' The production plant is filled from company columns on the same header row. Each
               ' order therefore carries its own ThinCompany instance, even when several orders
               ' share a plant.
               thinSaleOrder.Customer.ProductionPlant = New ThinCompany()
               ' CInt around the cast means the GlobalCompanyId result must convert to an integer.
               ' The plant name, nickname, code and connection string below are each trimmed after
               ' the cast.
               thinSaleOrder.Customer.ProductionPlant.Id = CInt(DBManagerCommon.Cast(q("GlobalCompanyId"), TypeCode.Int32, False))
               thinSaleOrder.Customer.ProductionPlant.Name = DBManagerCommon.Cast(q("CompanyName"), TypeCode.String, False).ToString().Trim()
               thinSaleOrder.Customer.ProductionPlant.NickName = DBManagerCommon.Cast(q("NickName"), TypeCode.String, False).ToString().Trim()
               thinSaleOrder.Customer.ProductionPlant.Code = DBManagerCommon.Cast(q("Code"), TypeCode.String, False).ToString().Trim()
               ' StoreManagementSystemClientId goes through CStr but is not trimmed, unlike the
               ' name, nickname and code around it.
               thinSaleOrder.Customer.ProductionPlant.StoreManagementSystemClientId = CStr(DBManagerCommon.Cast(q("StoreManagementSystemClientId"), TypeCode.String, False))
               thinSaleOrder.Customer.ProductionPlant.ConnString = DBManagerCommon.Cast(q("ConnString"), TypeCode.String, False).ToString().Trim()

               ' Company Address
               thinSaleOrder.Customer.ProductionPlant.Address = New Address()
               ' Address parts are copied without Trim. Trailing padding from the database stays
               ' in Street, City, State, ZipCode and the phone fields.
               thinSaleOrder.Customer.ProductionPlant.Address.Street = CStr(DBManagerCommon.Cast(q("Street"), TypeCode.String, False))
               thinSaleOrder.Customer.ProductionPlant.Address.City = CStr(DBManagerCommon.Cast(q("City"), TypeCode.String, False))
               thinSaleOrder.Customer.ProductionPlant.Address.State = CStr(DBManagerCommon.Cast(q("State"), TypeCode.String, False))
               thinSaleOrder.Customer.ProductionPlant.Address.ZipCode = CStr(DBManagerCommon.Cast(q("ZipCode"), TypeCode.String, False))
               thinSaleOrder.Customer.ProductionPlant.Address.Phone = CStr(DBManagerCommon.Cast(q("PhoneNumber"), TypeCode.String, False))
               thinSaleOrder.Customer.ProductionPlant.Address.Fax = CStr(DBManagerCommon.Cast(q("Fax"), TypeCode.String, False))
               thinSaleOrder.Customer.ProductionPlant.Address.TollFree = CStr(DBManagerCommon.Cast(q("TollFreeNumber"), TypeCode.String, False))

               ' OwnerId and ForeignId come from the OwnerCompanyId and ForeignId columns through
               ' FormatLoadEntitieInteger. Nothing in this method checks them against other
               ' columns.
               thinSaleOrder.Customer.OwnerId = FormatLoadEntitieInteger(q("OwnerCompanyId"))
               thinSaleOrder.Customer.ForeignId = FormatLoadEntitieInteger(q("ForeignId"))

               ' A null ReturnedId falls back to 0.
               If q("ReturnedId") IsNot DBNull.Value Then
                   thinSaleOrder.ReturnedId = CInt(q("ReturnedId"))
               Else
                   thinSaleOrder.ReturnedId = 0
               End If

               ' A null CustomerId falls back to 0.
               If q("CustomerId") IsNot DBNull.Value Then
                   thinSaleOrder.CustomerId = CInt(q("CustomerId"))
               Else
                   thinSaleOrder.CustomerId = 0
               End If

               ' Facility is built only when FacilityId is set. FacilityParentId must then be
               ' filled too, since CStr of a null column throws. A null code or name becomes
               ' an empty string through ToString.
               If q("FacilityId") IsNot DBNull.Value Then
                   ' The id is parsed from its text form: a FacilityId of 42 becomes "42" and then
                   ' 42. Text that is not a whole number makes Integer.Parse throw
                   ' FormatException.
                   thinSaleOrder.Facility = New Facility()
                   thinSaleOrder.Facility.Id = Integer.Parse(CStr(q("FacilityId")))
                   thinSaleOrder.Facility.Code = q("FacilityCode").ToString()
                   thinSaleOrder.Facility.Name = q("FacilityName").ToString()
                   thinSaleOrder.Facility.ParentId = Integer.Parse(CStr(q("FacilityParentId")))
               Else
                   ' Facility is Nothing for an order without a facility, so readers must check it
                   ' before using Id, Code or ParentId.
                   thinSaleOrder.Facility = Nothing
               End If

               ' A null OrderReference becomes String.Empty, whereas a null CustomerCode below
               ' becomes Nothing. Callers need different checks for the two fields.
               If q("OrderReference") IsNot DBNull.Value Then
                   thinSaleOrder.OrderReference = DBManagerCommon.Cast(q("OrderReference"), TypeCode.String, False).Trim()
               Else
                   thinSaleOrder.OrderReference = String.Empty
               End If

               If q("Tags") IsNot DBNull.Value Then
                   thinSaleOrder.Tags = DBManagerCommon.Cast(q("Tags"), TypeCode.String, False).Trim()
               Else
                   thinSaleOrder.Tags = String.Empty
               End If

               thinSaleOrder.DateCreated = CDate(q("DateCreated"))

               ' Assigning Nothing gives the default of the property's type. That is null for a
               ' nullable property and 0 for a plain Integer.
               If q("PrebookType") IsNot DBNull.Value Then
                   thinSaleOrder.PrebookType = CInt(q("PrebookType"))
               Else
                   thinSaleOrder.PrebookType = Nothing
               End If

               thinSaleOrder.SalesPerson = DBManagerCommon.Cast(q("SalesPerson"), TypeCode.String, False).Trim()

               ' A null CustomerCode gives Nothing rather than an empty string, unlike
               ' OrderReference and Tags above.
               If q("CustomerCode") IsNot DBNull.Value Then
                   thinSaleOrder.CustomerCode = DBManagerCommon.Cast(q("CustomerCode"), TypeCode.String, False).Trim()
               Else
                   thinSaleOrder.CustomerCode = Nothing
               End If

               thinSaleOrder.Carrier = New ThinCarrier()
               ' Header carrier columns are required: CInt and CStr of a null column throw.
               thinSaleOrder.Carrier.Id = CInt(q("CarrierId"))
               thinSaleOrder.Carrier.Name = CStr(q("CarrierName")).Trim()
               thinSaleOrder.Carrier.Alias = CStr(q("CarrierShortName")).Trim()
               ' SaleTypeId uses CInt directly, so a null value throws and every header row needs
               ' one.
               thinSaleOrder.SaleTypeId = CInt(q("SaleTypeId"))
               thinSaleOrder.StoreAllocationEnabled = CBool(DBManagerCommon.Cast(q("StoreAllocationEnabled"), TypeCode.Boolean, False))
               thinSaleOrder.ShippingMode = DBManagerCommon.Cast(q("ShippingMode"), TypeCode.Int32, False)
               thinSaleOrder.InvoicingMode = DBManagerCommon.Cast(q("InvoicingMode"), TypeCode.Int32, False)
               thinSaleOrder.LabelPrintingMode = DBManagerCommon.Cast(q("LabelPrintingMode"), TypeCode.Int32, False)
               thinSaleOrder.FinalCustomerId = DBManagerCommon.Cast(q("FinalCustomerId"), TypeCode.Int32, False)
               ' DeliveryDate, and DateTransferred below, are wrapped in CDate. Whatever Cast
               ' returns for them must therefore convert to a date.
               thinSaleOrder.DeliveryDate = CDate(DBManagerCommon.Cast(q("DeliveryDate"), TypeCode.DateTime, False))
               thinSaleOrder.FulFillmentDate = DBManagerCommon.Cast(q("FulFillmentDate"), TypeCode.DateTime, True)
               thinSaleOrder.FinalCustomerPONumber = DBManagerCommon.Cast(q("FinalCustomerPONumber"), TypeCode.String, False)
               thinSaleOrder.SaleStandingOrderId = DBManagerCommon.Cast(q("SaleStandingOrderId"), TypeCode.Int32, True)
               ' A null SaleOrderRelationShipMode is caught here and gives 0, so Cast only sees
               ' filled values for this column.
               If q("SaleOrderRelationShipMode") IsNot DBNull.Value Then
                   thinSaleOrder.SaleOrderRelationShipMode = DBManagerCommon.Cast(q("SaleOrderRelationShipMode"), TypeCode.Int32, False)
               Else
                   thinSaleOrder.SaleOrderRelationShipMode = 0
               End If
               thinSaleOrder.LabelPrintingMode = DBManagerCommon.Cast(q("LabelPrintingMode"), TypeCode.Int32, False)
               thinSaleOrder.DateTransferred = CDate(DBManagerCommon.Cast(q("DateTransferred"), TypeCode.DateTime, False))
               ' A null or missing SalesProgram gives 0. Otherwise the stored number is cast to
               ' the enum without any range check: a stored 3 gives the member with value 3, and a
               ' number with no matching member is kept as it is.
               If q("SalesProgram") Is Nothing OrElse q("SalesProgram") Is DBNull.Value Then
                   thinSaleOrder.SalesProgram = 0
               Else
                   thinSaleOrder.SalesProgram = CType(q("SalesProgram"), SalesProgram)
               End If
               If q("StandingOrderDayOfWeek") Is Nothing OrElse q("StandingOrderDayOfWeek") Is DBNull.Value Then
                   ' -1 marks a missing standing order day so it cannot be confused with day
                   ' 0.
                   thinSaleOrder.StandingOrderDayOfWeek = -1
               Else
                   thinSaleOrder.StandingOrderDayOfWeek = DBManagerCommon.Cast(q("StandingOrderDayOfWeek"), TypeCode.Int32, False)
               End If
               ' The column is CustomerVendorAccountId, but the property is
               ' CustomerVendorAccountNumberId, so the two names differ when tracing this field.
               If q("CustomerVendorAccountId") IsNot Nothing AndAlso Not q("CustomerVendorAccountId") Is DBNull.Value Then
                   thinSaleOrder.CustomerVendorAccountNumberId = DBManagerCommon.Cast(q("CustomerVendorAccountId"), TypeCode.Int32, False)
               Else
                   thinSaleOrder.CustomerVendorAccountNumberId = Nothing
               End If

               ' Column names passed to the DataRow indexer match without regard to case.
               ' Numberofinvoices here therefore finds a column spelled NumberOfInvoices, as used
               ' in the store order loop.
               If q("Numberofinvoices") IsNot Nothing AndAlso Not q("Numberofinvoices") Is DBNull.Value Then
                   thinSaleOrder.NumberOfinvoices = DBManagerCommon.Cast(q("Numberofinvoices"), TypeCode.Int32, False)
               Else
                   thinSaleOrder.NumberOfinvoices = Nothing
               End If

               If q("InvoiceIntegrationNumber") IsNot DBNull.Value Then
                   ' On the header, the invoice integration number is read from the row. Each
                   ' store order below instead fetches its own through
                   ' GetStoreOrderInvoiceIntegrationNumber.
                   thinSaleOrder.InvoiceIntegrationNumber = CStr(q("InvoiceIntegrationNumber")).Trim()
               Else
                   thinSaleOrder.InvoiceIntegrationNumber = Nothing
               End If

               ' Total amount and status are fetched by order id, with a separate call per
               ' order, rather than read from the row.
               thinSaleOrder.TotalAmount = GetOrderTotalAmount(thinSaleOrder.Id)
               thinSaleOrder.Status = GetSaleOrderStatus(thinSaleOrder.Id)
               ' This tests for Nothing only, so a DBNull VoidedBy is still passed to Cast. The
               ' result of that call decides what VoidedBy holds.
               If q("VoidedBy") IsNot Nothing Then
                   thinSaleOrder.VoidedBy = DBManagerCommon.Cast(q("VoidedBy"), TypeCode.String, False)
               End If

               ' A null IsRealOrder counts as a real order.
               If q("IsRealOrder") IsNot DBNull.Value Then
                   thinSaleOrder.IsRealOrder = DBManagerCommon.Cast(q("IsRealOrder"), TypeCode.Boolean, False)
               Else
                   thinSaleOrder.IsRealOrder = True
               End If

               ' A null IsMaster counts as not master.
               If q("IsMaster") IsNot DBNull.Value Then
                   thinSaleOrder.IsMaster = DBManagerCommon.Cast(q("IsMaster"), TypeCode.Boolean, False)
               Else
                   thinSaleOrder.IsMaster = False
               End If

               ' WeekDay, Ocurrency, StartDate, EndDate and ShippingDay share one pattern: null
               ' gives Nothing, otherwise the value is converted. The two dates go through CDate
               ' and the rest through Cast.
               If q("WeekDay") Is Nothing OrElse q("WeekDay") Is DBNull.Value Then
                   thinSaleOrder.WeekDay = Nothing
               Else
                   thinSaleOrder.WeekDay = DBManagerCommon.Cast(q("WeekDay"), TypeCode.Int32, False)

               End If

               If q("Ocurrency") Is Nothing OrElse q("Ocurrency") Is DBNull.Value Then
                   thinSaleOrder.Ocurrency = Nothing
               Else
                   thinSaleOrder.Ocurrency = DBManagerCommon.Cast(q("Ocurrency"), TypeCode.Int32, False)

               End If
               If q("StartDate") Is Nothing OrElse q("StartDate") Is DBNull.Value Then
                   thinSaleOrder.StartDate = Nothing
               Else
                   thinSaleOrder.StartDate = CDate(q("StartDate"))

               End If

               If q("EndDate") Is Nothing OrElse q("EndDate") Is DBNull.Value Then
                   thinSaleOrder.EndDate = Nothing
               Else
                   thinSaleOrder.EndDate = CDate(q("EndDate"))

               End If

               If q("ShippingDay") Is Nothing OrElse q("ShippingDay") Is DBNull.Value Then
                   thinSaleOrder.ShippingDay = Nothing
               Else
                   thinSaleOrder.ShippingDay = DBManagerCommon.Cast(q("ShippingDay"), TypeCode.Int32, False)

               End If

               ' IsAutoRenewal defaults to False for a null column, so an order with no stored
               ' value counts as not renewing.
               If q("IsAutoRenewal") Is Nothing OrElse q("IsAutoRenewal") Is DBNull.Value Then
                   thinSaleOrder.IsAutoRenewal = False
               Else
                   thinSaleOrder.IsAutoRenewal = DBManagerCommon.Cast(q("IsAutoRenewal"), TypeCode.Boolean, False)

               End If

               ' All header fields are set on thinSaleOrder before the full SaleOrder is built
               ' from it here. Everything after this point fills thicSaleOrder.
               ' thinSaleOrder.Id and CompanyId still serve as the join keys for the child
               ' rows.
               thicSaleOrder = RuntimeObject.BuildObjectFromBase(Of SaleOrder)(thinSaleOrder)
               ' An order with no rows in table 2 keeps this empty list, so Lines is not Nothing
               ' on any returned order.
               thicSaleOrder.Lines = New List(Of SaleOrderLine)
               ' Lines are matched on CompanyId and OrderId. ToArray takes the matching rows
               ' once, before the loop body runs.
               For Each ObjRow As DataRow In (From orderLineRow In dsSaleOrder.Tables(2)
                                              Where (
                                                  CType(orderLineRow("CompanyId"), Integer) = CType(q("CompanyId"), Integer) AndAlso
                                                  CType(orderLineRow("OrderId"), Integer) = thinSaleOrder.Id)).ToArray()

                   ' A new line object is made per matching row. Everything below, up to the Add
                   ' at the end of the loop, fills this one object.
                   Dim SaleOrderLine As New SaleOrderLine()
                   ' Clone copies table 3's columns and constraints but no rows. The loop below
                   ' then imports this line's detail rows into the copy, and table 3 itself stays
                   ' unchanged.
                   Dim SaleOrderLineTable As DataTable = dsSaleOrder.Tables(3).Clone()
                   ' Detail rows must match on all three keys: CompanyId, LineId and OrderId.
                   ' ToList fixes the set of rows before the import loop runs.
                   Dim LineDetailRows As List(Of DataRow) = (From lineDetailRow In dsSaleOrder.Tables(3)
                                                             Where (
                                                                 CType(lineDetailRow("CompanyId"), Integer) = CType(ObjRow("CompanyId"), Integer) AndAlso
                                                                 CType(lineDetailRow("LineId"), Integer) = CType(ObjRow("LineId"), Integer) AndAlso
                                                                 CType(lineDetailRow("OrderId"), Integer) = thinSaleOrder.Id)).ToList

                   For Each lineObjrow As DataRow In LineDetailRows
                       SaleOrderLineTable.ImportRow(lineObjrow)
                   Next
                   ' The line id is kept as trimmed text and compared against LineId in the
                   ' child filters below.
                   SaleOrderLine.Id = ObjRow("LineId").ToString().Trim()
                   ' OrderId, Pack, ProductName and BoxCode are read through ToString, so a null
                   ' column gives an empty string instead of throwing.
                   SaleOrderLine.OrderId = ObjRow("OrderId").ToString().Trim()
                   SaleOrderLine.Pack = ObjRow("Pack").ToString().Trim()
                   ' The text converts to the enum through its number: "2" gives the member
                   ' with value 2, and non-numeric text throws.
                   SaleOrderLine.PackUnit = CType(ObjRow("PackUnit").ToString().Trim(), Common.BusinessEntities.EnumPackUnits)
                   ' ToString of a null Price gives an empty string, and CDbl of that throws,
                   ' so each line needs a price.
                   SaleOrderLine.Price = CDbl(ObjRow("Price").ToString().Trim())
                   ' ProductName comes from the Name column. The same column also becomes
                   ' ProductCategory.Name when the line has a category.
                   SaleOrderLine.ProductName = ObjRow("Name").ToString().Trim()
                   SaleOrderLine.BoxCode = ObjRow("BoxCode").ToString().Trim()

                   ' StemsPerBunch is cast as Single, while Boxes and the assigned and projected
                   ' box counts are cast as Int32.
                   SaleOrderLine.Boxes = DBManagerCommon.Cast(ObjRow("Boxes"), TypeCode.Int32, False)
                   SaleOrderLine.StemsPerBunch = DBManagerCommon.Cast(ObjRow("StemsPerBunch"), TypeCode.Single, False)

                   SaleOrderLine.BoxesAssigned = DBManagerCommon.Cast(ObjRow("BoxesAssigned"), TypeCode.Int32, False)
                   SaleOrderLine.BoxesProjected = DBManagerCommon.Cast(ObjRow("BoxesProjected"), TypeCode.Int32, False)


                   ' Product stays unset when RecipeId is null. The UPC block below then sets
                   ' UPCBox to Nothing, and the specification lookup is skipped.
                   If ObjRow("RecipeId") IsNot DBNull.Value Then
                       ' The raw RecipeId value is handed to GetThinProduct without conversion.
                       ' The UPC block and the product specification lookup below both depend on
                       ' whether this leaves Product set.
                       SaleOrderLine.Product = DBManagerProducts.GetThinProduct(ObjRow("RecipeId"))
                   End If

                   ' CostUnit keeps its default when the column is null, so Cast only runs on
                   ' filled values.
                   If ObjRow("CostUnit") IsNot DBNull.Value Then
                       SaleOrderLine.CostUnit = DBManagerCommon.Cast(ObjRow("CostUnit"), TypeCode.Int32, False)
                   End If

                   ' SKU is taken from the Slot column and trimmed.
                   SaleOrderLine.SKU = ObjRow("Slot").ToString().Trim()
                   SaleOrderLine.IntegrationCode = ObjRow("IntegrationCode").ToString().Trim()

                   SaleOrderLine.SaleOrderLineStores = New List(Of ThinSaleOrderLineStore)

                   ' Store splits are matched on company, order and line.
                   For Each objDr As DataRow In (From d In dsSaleOrder.Tables(4)
                                                 Where CType(d("CompanyId"), Integer) = thinSaleOrder.CompanyId _
                                                    AndAlso (CType(d("OrderId"), Integer) = thinSaleOrder.Id _
                                                    AndAlso (CType(d("LineId"), Integer) = SaleOrderLine.Id)))
                       Dim SaleOrderLineStore As New ThinSaleOrderLineStore()
                       ' LineId is cast again from the split row rather than copied from
                       ' SaleOrderLine.Id. The filter above has already matched this row to the
                       ' current line.
                       SaleOrderLineStore.LineId = DBManagerCommon.Cast(objDr("LineId"), TypeCode.Int32, False)
                       ' StoreId comes from the split row's CustomerId column through CInt, so
                       ' that column must be filled on every store split.
                       SaleOrderLineStore.StoreId = CInt(objDr("CustomerId"))
                       ' Boxes, Price and BoxesInvoiced are set to Nothing when the column is
                       ' null, instead of being converted.
                       If objDr("Boxes") Is DBNull.Value Then
                           SaleOrderLineStore.Boxes = Nothing
                       Else
                           ' Boxes and Price use CInt and CDbl directly once the null case is
                           ' handled, so filled values must convert to numbers.
                           SaleOrderLineStore.Boxes = CInt(objDr("Boxes"))
                       End If
                       If objDr("Price") Is DBNull.Value Then
                           SaleOrderLineStore.Price = Nothing
                       Else
                           SaleOrderLineStore.Price = CDbl(objDr("Price"))
                       End If
                       SaleOrderLineStore.ExternalSequenceNumber = DBManagerCommon.Cast(objDr("ExternalSequenceNumber"), TypeCode.Int32, False)
                       ' GoalUnits on a store split is cast as Decimal with the third argument
                       ' True, unlike the other split fields.
                       SaleOrderLineStore.GoalUnits = DBManagerCommon.Cast(objDr("GoalUnits"), TypeCode.Decimal, True)
                       If objDr("BoxesInvoiced") Is DBNull.Value Then
                           SaleOrderLineStore.BoxesInvoiced = Nothing
                       Else
                           SaleOrderLineStore.BoxesInvoiced = CInt(DBManagerCommon.Cast(objDr("BoxesInvoiced"), TypeCode.Int32, False))
                       End If
                       SaleOrderLine.SaleOrderLineStores.Add(SaleOrderLineStore)
                   Next

                   ' Each line starts with an empty subline list, so a line without sublines keeps
                   ' an empty list rather than Nothing.
                   SaleOrderLine.SubLines = New List(Of SaleOrderSubLine)()

                   ' Unlike lines and store splits, sublines are matched on OrderId and LineId
                   ' only, without CompanyId.
                   For Each objDr As DataRow In (From d In dsSaleOrder.Tables(5)
                                                 Where (CInt(d("OrderId")) = thinSaleOrder.Id AndAlso (CInt(d("LineId")) = SaleOrderLine.Id)))
                       Dim SaleOrderSubLine As New SaleOrderSubLine()
                       ' The subline's own id comes from the OrderSubLineId column. OrderLineId is
                       ' filled from the LineId column that the filter used.
                       SaleOrderSubLine.Id = DBManagerCommon.Cast(objDr("OrderSubLineId"), TypeCode.Int32, False)
                       SaleOrderSubLine.OrderId = DBManagerCommon.Cast(objDr("OrderId"), TypeCode.Int32, False)
                       SaleOrderSubLine.OrderLineId = DBManagerCommon.Cast(objDr("LineId"), TypeCode.Int32, False)
                       ' PONumber, ShipToName, Boxes and LabelsPrinted wrap Cast in CStr or CInt,
                       ' so their results must convert to those types.
                       SaleOrderSubLine.PONumber = CStr(DBManagerCommon.Cast(objDr("PONumber"), TypeCode.String, False))
                       SaleOrderSubLine.ShipToName = CStr(DBManagerCommon.Cast(objDr("ShipToName"), TypeCode.String, False))
                       SaleOrderSubLine.Boxes = CInt(DBManagerCommon.Cast(objDr("Boxes"), TypeCode.Int32, False))
                       SaleOrderSubLine.LabelsPrinted = CInt(DBManagerCommon.Cast(objDr("LabelsPrinted"), TypeCode.Int32, False))
                       ' CreationDate comes from the DateCreated column of the subline row.
                       SaleOrderSubLine.CreationDate = DBManagerCommon.Cast(objDr("DateCreated"), TypeCode.DateTime, False)
                       If objDr("ExternalSequenceNumber") IsNot DBNull.Value Then
                           ' The sequence number is parsed from its text; a null column gives
                           ' Nothing.
                           SaleOrderSubLine.ExternalSequenceNumber = Integer.Parse(CStr(objDr("ExternalSequenceNumber")))
                       Else
                           SaleOrderSubLine.ExternalSequenceNumber = Nothing
                       End If
                       ' BoxesCancelled has no null check of its own, so its null handling rests
                       ' on Cast.
                       SaleOrderSubLine.BoxesCancelled = DBManagerCommon.Cast(objDr("BoxesCancelled"), TypeCode.Int32, False)

                       ' From here on, the ship-to fields are copied one to one from columns of
                       ' the same name, with no trimming.
                       SaleOrderSubLine.ShipMethod = DBManagerCommon.Cast(objDr("ShipMethod"), TypeCode.String, False)
                       SaleOrderSubLine.ShipMethodCode = DBManagerCommon.Cast(objDr("ShipMethodCode"), TypeCode.String, False)
                       SaleOrderSubLine.ShipToLine = DBManagerCommon.Cast(objDr("ShipToLine"), TypeCode.String, False)
                       SaleOrderSubLine.ShipToLine2 = DBManagerCommon.Cast(objDr("ShipToLine2"), TypeCode.String, False)
                       SaleOrderSubLine.ShipToLine3 = DBManagerCommon.Cast(objDr("ShipToLine3"), TypeCode.String, False)
                       SaleOrderSubLine.ShipToCity = DBManagerCommon.Cast(objDr("ShipToCity"), TypeCode.String, False)
                       SaleOrderSubLine.ShipToState = DBManagerCommon.Cast(objDr("ShipToState"), TypeCode.String, False)
                       SaleOrderSubLine.ShipToZip = DBManagerCommon.Cast(objDr("ShipToZip"), TypeCode.String, False)
                       SaleOrderSubLine.ShipToCountry = DBManagerCommon.Cast(objDr("ShipToCountry"), TypeCode.String, False)
                       SaleOrderSubLine.ShipToPhone = DBManagerCommon.Cast(objDr("ShipToPhone"), TypeCode.String, False)
                       SaleOrderSubLine.ShipToAttention = DBManagerCommon.Cast(objDr("ShipToAttention"), TypeCode.String, False)
                       SaleOrderSubLine.Title = DBManagerCommon.Cast(objDr("Title"), TypeCode.String, False)
                       ' GiftOrder is cast as Boolean and Cost as Decimal. GiftMessage next to
                       ' them is copied as text.
                       SaleOrderSubLine.GiftOrder = DBManagerCommon.Cast(objDr("GiftOrder"), TypeCode.Boolean, False)
                       SaleOrderSubLine.GiftMessage = DBManagerCommon.Cast(objDr("GiftMessage"), TypeCode.String, False)
                       SaleOrderSubLine.Cost = DBManagerCommon.Cast(objDr("Cost"), TypeCode.Decimal, False)
                       SaleOrderSubLine.CustomerOrderNumber = DBManagerCommon.Cast(objDr("CustomerOrderNumber"), TypeCode.String, False)

                       ' The warehouse and bill-to fields are copied column for column and
                       ' untrimmed, in the same way as the ship-to block.
                       SaleOrderSubLine.Warehouse = DBManagerCommon.Cast(objDr("Warehouse"), TypeCode.String, False)
                       SaleOrderSubLine.BillTo = DBManagerCommon.Cast(objDr("BillTo"), TypeCode.String, False)
                       SaleOrderSubLine.BillToLocation = DBManagerCommon.Cast(objDr("BillToLocation"), TypeCode.String, False)
                       SaleOrderSubLine.BillToAddressLine1 = DBManagerCommon.Cast(objDr("BillToAddressLine1"), TypeCode.String, False)
                       SaleOrderSubLine.BillToAddressLine2 = DBManagerCommon.Cast(objDr("BillToAddressLine2"), TypeCode.String, False)
                       SaleOrderSubLine.BillToAddressLine3 = DBManagerCommon.Cast(objDr("BillToAddressLine3"), TypeCode.String, False)
                       SaleOrderSubLine.BillToCityName = DBManagerCommon.Cast(objDr("BillToCityName"), TypeCode.String, False)
                       SaleOrderSubLine.BillToState = DBManagerCommon.Cast(objDr("BillToState"), TypeCode.String, False)
                       SaleOrderSubLine.BillToZip = DBManagerCommon.Cast(objDr("BillToZip"), TypeCode.String, False)
                       SaleOrderSubLine.BillToCountryCode = DBManagerCommon.Cast(objDr("BillToCountryCode"), TypeCode.String, False)
                       SaleOrderSubLine.BillToCountryName = DBManagerCommon.Cast(objDr("BillToCountryName"), TypeCode.String, False)
                       SaleOrderSubLine.AuthorName = DBManagerCommon.Cast(objDr("AuthorName"), TypeCode.String, False)
                       SaleOrderSubLine.BindingCode = DBManagerCommon.Cast(objDr("BindingCode"), TypeCode.String, False)
                       SaleOrderSubLine.SellerOfRecord = DBManagerCommon.Cast(objDr("SellerOfRecord"), TypeCode.String, False)
                       ' CustomerUnitPrice is left at its default when the column is null.
                       If objDr("CustomerUnitPrice") IsNot DBNull.Value Then
                           SaleOrderSubLine.CustomerUnitPrice = DBManagerCommon.Cast(objDr("CustomerUnitPrice"), TypeCode.Decimal, False)
                       End If
                       ' Sublines are added in table 5's row order for this line.
                       SaleOrderLine.SubLines.Add(SaleOrderSubLine)
                   Next
                   ' Each line gets a fresh vendor list, and lines with no vendor rows keep it
                   ' empty.
                   SaleOrderLine.OrderLineVendors = New List(Of SaleOrderLineVendor)
                   ' Vendors are matched on OrderLineId alone.
                   For Each objDr As DataRow In (From d In dsSaleOrder.Tables(6) Where (CInt(d("OrderLineId")) = SaleOrderLine.Id))
                       ' The vendor's dates come from the CreationUtcDateTime and
                       ' ModificationUtcDateTime columns. The box rows below use the DateCreated
                       ' and DateModified columns instead.
                       Dim OrderLineVendor As Object = New SaleOrderLineVendor With {
                           .Id = DBManagerCommon.Cast(objDr("OrderLineVendorId"), TypeCode.Int32, False),
                           .OrderLineId = DBManagerCommon.Cast(objDr("OrderLineId"), TypeCode.Int32, False),
                           .VendorId = DBManagerCommon.Cast(objDr("VendorId"), TypeCode.Int32, False),
                           .VendorCode = DBManagerCommon.Cast(objDr("VendorCode"), TypeCode.String, False),
                           .Boxes = DBManagerCommon.Cast(objDr("Boxes"), TypeCode.Int32, False),
                           .CreationDate = DBManagerCommon.Cast(objDr("CreationUtcDateTime"), TypeCode.DateTime, False),
                           .DateModified = DBManagerCommon.Cast(objDr("ModificationUtcDateTime"), TypeCode.DateTime, False)
                       }
                       SaleOrderLine.OrderLineVendors.Add(OrderLineVendor)
                   Next
                   ' Only the first matching box row becomes SaleOrderLineBox; further rows
                   ' for the line are ignored, and no row gives Nothing. Box rows are matched
                   ' on LineId alone.
                   SaleOrderLine.SaleOrderLineBox = (From d In dsSaleOrder.Tables(7) Where (CInt(d("LineId")) = SaleOrderLine.Id)).Select(
                       Function(y)
                           ' FirstOrDefault stops the lazy Select at the first match, so this body
                           ' runs for at most one box row per line.
                           Dim OrderLineBox = New SaleOrderLineBox()
                           OrderLineBox.Id = DBManagerCommon.Cast(y("OrderLineBoxId"), TypeCode.Int32, False)
                           OrderLineBox.LineId = DBManagerCommon.Cast(y("LineId"), TypeCode.Int32, False)
                           OrderLineBox.BoxCode = DBManagerCommon.Cast(y("BoxCode"), TypeCode.String, False)
                           OrderLineBox.BoxSizeCode = DBManagerCommon.Cast(y("BoxSizeCode"), TypeCode.String, False)
                           OrderLineBox.CreationDate = DBManagerCommon.Cast(y("DateCreated"), TypeCode.DateTime, False)
                           OrderLineBox.DateModified = DBManagerCommon.Cast(y("DateModified"), TypeCode.DateTime, False)


                           Return OrderLineBox

                       End Function).FirstOrDefault()

                   If SaleOrderLine.Product IsNot Nothing Then
                       ' UPC, PullDate and RetailPrice on a line can hold several values
                       ' joined by this separator. For combo products without box-level
                       ' values, only the first part is used: "A<sep>B" gives "A".
                       Dim separator As Char = Chr(166)

                       SaleOrderLine.UPCBox = New Products.BusinessEntities.UPCLabel()
                       ' For a combo, the box-level column wins, then the first part of the
                       ' line column, then an empty string. Non-combo lines take the line
                       ' columns whole, without splitting.
                       If SaleOrderLine.Product.IsCombo Then
                           If ObjRow("UPCBox") IsNot DBNull.Value Then
                               SaleOrderLine.UPCBox.Number = CStr(DBManagerCommon.Cast(ObjRow("UPCBox"), TypeCode.String, False).Trim())
                           Else
                               If ObjRow("UPC") IsNot DBNull.Value Then
                                   ' Split followed by index 0 returns the text before the first
                                   ' separator, or the whole value when there is no separator, so
                                   ' "A" alone gives "A". The result is then trimmed.
                                   SaleOrderLine.UPCBox.Number = CStr(DBManagerCommon.Cast(ObjRow("UPC").ToString().Split(New Char() {separator})(0), TypeCode.String, False).Trim())

                               Else
                                   SaleOrderLine.UPCBox.Number = ""
                               End If
                           End If

                           ' PullDate follows the same order as the UPC number: PullDateBox first,
                           ' then the first part of PullDate, then an empty string.
                           If ObjRow("PullDateBox") IsNot DBNull.Value Then
                               SaleOrderLine.UPCBox.PullDate = CStr(DBManagerCommon.Cast(ObjRow("PullDateBox"), TypeCode.String, False).Trim())
                           Else
                               If ObjRow("PullDate") IsNot DBNull.Value Then
                                   SaleOrderLine.UPCBox.PullDate = CStr(DBManagerCommon.Cast(ObjRow("PullDate").ToString().Split(New Char() {separator})(0), TypeCode.String, False).Trim())
                               Else
                                   SaleOrderLine.UPCBox.PullDate = ""
                               End If
                           End If
                           ' RetailPrice repeats the same fallback, using RetailPriceBox and then
                           ' RetailPrice.
                           If ObjRow("RetailPriceBox") IsNot DBNull.Value Then
                               SaleOrderLine.UPCBox.RetailPrice = CStr(DBManagerCommon.Cast(ObjRow("RetailPriceBox"), TypeCode.String, False).Trim())
                           Else
                               If ObjRow("RetailPrice") IsNot DBNull.Value Then
                                   SaleOrderLine.UPCBox.RetailPrice = CStr(DBManagerCommon.Cast(ObjRow("RetailPrice").ToString().Split(New Char() {separator})(0), TypeCode.String, False).Trim())
                               Else
                                   SaleOrderLine.UPCBox.RetailPrice = ""

                               End If
                           End If
                       Else
                           ' For a non-combo product, the whole UPC, PullDate and RetailPrice
                           ' values are trimmed after Cast. A value that contains separators
                           ' therefore keeps all its parts.
                           SaleOrderLine.UPCBox.Number = CStr(DBManagerCommon.Cast(ObjRow("UPC"), TypeCode.String, False).Trim())
                           SaleOrderLine.UPCBox.PullDate = CStr(DBManagerCommon.Cast(ObjRow("PullDate"), TypeCode.String, False).Trim())
                           SaleOrderLine.UPCBox.RetailPrice = CStr(DBManagerCommon.Cast(ObjRow("RetailPrice"), TypeCode.String, False).Trim())
                       End If
                       ' Comments and name are not trimmed, unlike the number, pull date and
                       ' retail price.
                       SaleOrderLine.UPCBox.Comments = CStr(DBManagerCommon.Cast(ObjRow("UPCComments"), TypeCode.String, False))
                       SaleOrderLine.UPCBox.Name = CStr(DBManagerCommon.Cast(ObjRow("UPCName"), TypeCode.String, False))
                   Else
                       ' With no product the line has no UPCBox, so readers must check for Nothing
                       ' before reading the label fields.
                       SaleOrderLine.UPCBox = Nothing
                   End If

                   ' A null VendorCode becomes an empty string, since DBNull's text is empty.
                   SaleOrderLine.VendorCode = ObjRow("VendorCode").ToString()

                   ' CustomerPackUnit is cast as Int32 and is separate from PackUnit, which went
                   ' through the enum above.
                   SaleOrderLine.CustomerPackUnit = DBManagerCommon.Cast(ObjRow("CustomerPackUnit"), TypeCode.Int32, False)

                   ' Starting from an empty string means a line with no farm comments gets ""
                   ' rather than Nothing.
                   Dim comments As String = ""
                   ' Farm comments from table 8 are joined in row order with no separator:
                   ' "Cut short" and "Rush" give "Cut shortRush".
                   For Each objDr As DataRow In (From dr In dsSaleOrder.Tables(8) Where CInt(dr("OrderLineId")) = SaleOrderLine.Id)
                       ' Each row's Comments value is appended as Cast returns it, with no
                       ' trimming.
                       comments += DBManagerCommon.Cast(objDr("Comments"), TypeCode.String, False)
                   Next
                   SaleOrderLine.FarmComments = comments

                   ' The line's ExternalSequenceNumber is cast directly. The subline's, by
                   ' contrast, is parsed from text after a null check.
                   SaleOrderLine.ExternalSequenceNumber = DBManagerCommon.Cast(ObjRow("ExternalSequenceNumber"), TypeCode.Int32, False)
                   SaleOrderLine.Comments = DBManagerCommon.Cast(ObjRow("Comments"), TypeCode.String, False)
                   SaleOrderLine.UPCLabelType = DBManagerCommon.Cast(ObjRow("UPCLabelType"), TypeCode.String, False)
                   SaleOrderLine.MiscCode = DBManagerCommon.Cast(ObjRow("MiscCode"), TypeCode.String, False)
                   SaleOrderLine.UPCText1 = DBManagerCommon.Cast(ObjRow("UPCText1"), TypeCode.String, False)
                   ' UPCName is read again here for the line itself. When the line has a product,
                   ' SaleOrderLine.UPCName and UPCBox.Name hold the same column's value.
                   SaleOrderLine.UPCName = DBManagerCommon.Cast(ObjRow("UPCName"), TypeCode.String, False)
                   SaleOrderLine.FoodCode = DBManagerCommon.Cast(ObjRow("FoodCode"), TypeCode.String, False)
                   SaleOrderLine.LastDateModified = DBManagerCommon.Cast(ObjRow("LastDateModified"), TypeCode.DateTime, False)
                   ' BoxesInvoiced has no null check, while BoxesProduced below keeps its default
                   ' when the column is null.
                   SaleOrderLine.BoxesInvoiced = DBManagerCommon.Cast(ObjRow("BoxesInvoiced"), TypeCode.Int32, False)
                   If ObjRow("BoxesProduced") IsNot DBNull.Value Then
                       SaleOrderLine.BoxesProduced = DBManagerCommon.Cast(ObjRow("BoxesProduced"), TypeCode.Int32, False)
                   End If
                   If ObjRow("SleeveCode") IsNot DBNull.Value Then
                       ' SleeveCode is set through ToString without Trim, unlike CustomerReference
                       ' and CustomerComments below.
                       SaleOrderLine.SleeveCode = ObjRow("SleeveCode").ToString()
                   End If
                   If ObjRow("ParentKitId") IsNot DBNull.Value Then
                       ' CInt runs only on filled values here, because the null case is handled in
                       ' the Else branch.
                       SaleOrderLine.ParentKitId = CInt(ObjRow("ParentKitId"))
                   Else
                       ' -1 marks a line that belongs to no parent kit.
                       SaleOrderLine.ParentKitId = -1
                   End If
                   If ObjRow("CustomerReference") IsNot DBNull.Value Then
                       SaleOrderLine.CustomerReference = ObjRow("CustomerReference").ToString().Trim()
                   End If
                   If ObjRow("CustomerComments") IsNot DBNull.Value Then
                       SaleOrderLine.CustomerComments = ObjRow("CustomerComments").ToString().Trim()
                   End If
                   ' The customer-side unit of measure, quantity and unit price are cast to
                   ' String, Decimal and Decimal.
                   SaleOrderLine.CustomerUnitOfMeasure = DBManagerCommon.Cast(ObjRow("CustomerUnitOfMeasure"), TypeCode.String, False)
                   SaleOrderLine.CustomerQuantity = DBManagerCommon.Cast(ObjRow("CustomerQuantity"), TypeCode.Decimal, False)
                   SaleOrderLine.CustomerUnitPrice = DBManagerCommon.Cast(ObjRow("CustomerUnitPrice"), TypeCode.Decimal, False)
                   ' The value goes through nullable Decimal to nullable Integer. That
                   ' conversion rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4.
                   SaleOrderLine.BoxesShipped = CType(CType(DBManagerCommon.Cast(ObjRow("BoxesShipped"), TypeCode.Decimal, False), Decimal?), Integer?)
                   ' This replaces the trimmed IntegrationCode set earlier with the untrimmed
                   ' column value. If the cast throws, the code becomes empty instead of
                   ' keeping the earlier value.
                   Try
                       SaleOrderLine.IntegrationCode = DBManagerCommon.Cast(ObjRow("IntegrationCode"), TypeCode.String, False)
                   Catch ex As Exception
                       SaleOrderLine.IntegrationCode = ""
                   End Try

                   SaleOrderLine.Bunches = DBManagerCommon.TryParse(ObjRow("Bunches"), TypeCode.Decimal, False)
                   SaleOrderLine.GoalUnits = DBManagerCommon.TryParse(ObjRow("GoalUnits"), TypeCode.Decimal, False)
                   ' The kit component and original recipe fields are copied as cast.
                   ' OriginalRecipeIsCombo is separate from Product.IsCombo, which the UPC block
                   ' uses.
                   SaleOrderLine.ProductKitComponentId = DBManagerCommon.Cast(ObjRow("ProductKitComponentId"), TypeCode.Int32, False)
                   SaleOrderLine.OriginalRecipeId = DBManagerCommon.Cast(ObjRow("OriginalRecipeId"), TypeCode.Int32, False)
                   SaleOrderLine.OriginalRecipeIsCombo = DBManagerCommon.Cast(ObjRow("OriginalRecipeIsCombo"), TypeCode.Boolean, False)
                   SaleOrderLine.UPCBase = DBManagerCommon.Cast(ObjRow("UPCBase"), TypeCode.String, False)

                   ' Approval and rejection dates and users are copied independently of each
                   ' other. Nothing here checks that only one of the two pairs is filled.
                   SaleOrderLine.DateApproved = DBManagerCommon.Cast(ObjRow("DateApproved"), TypeCode.DateTime, False)
                   SaleOrderLine.ApprovedBy = DBManagerCommon.Cast(ObjRow("ApprovedBy"), TypeCode.String, False)
                   SaleOrderLine.DateRejected = DBManagerCommon.Cast(ObjRow("DateRejected"), TypeCode.DateTime, False)
                   SaleOrderLine.RejectedBy = DBManagerCommon.Cast(ObjRow("RejectedBy"), TypeCode.String, False)
                   SaleOrderLine.Amount = DBManagerCommon.Cast(ObjRow("Amount"), TypeCode.Decimal, False)
                   ' DefaultVendorId keeps its default when the column is null.
                   If ObjRow("DefaultVendorId") IsNot DBNull.Value Then
                       SaleOrderLine.DefaultVendorId = DBManagerCommon.Cast(ObjRow("DefaultVendorId"), TypeCode.Int32, False)
                   End If

                   ' UPCProducts starts as an empty list on every line.
                   SaleOrderLine.UPCProducts = New List(Of Products.BusinessEntities.ProductSpecification)()
                   SaleOrderLine.StemsReturned = DBManagerCommon.Cast(ObjRow("StemsReturned"), TypeCode.Int32, False)
                   If SaleOrderLine.Product IsNot Nothing Then

                       ' Both settings are read from DBManagerProducts once per line that has a
                       ' product, not once per order.
                       Dim currentProductModel As Enums.ActiveProductModel = DBManagerProducts.GetActiveProductModel()
                       Dim IsProductGetFromDataSet As Boolean = DBManagerProducts.IsProductGetFromDataSet()


                       ' Only the Original product model looks the product up in table 9; any
                       ' other model skips the lookup.
                       If currentProductModel = Enums.ActiveProductModel.Original Then
                           Dim ProductSpecification As Product
                           ' Table 9 rows are matched on ProductIdentifier against the line
                           ' product's identifier. A new ProductRowScope carrying this data set
                           ' and manager loads each matching row. FirstOrDefault stops the lazy
                           ' Select after the first match, so LoadProduct runs for at most one
                           ' row, and no match gives Nothing.
                           ProductSpecification = (From Product In dsSaleOrder.Tables(9)
                                                   Where (
                                                       CType(Product("ProductIdentifier"), Guid?) = SaleOrderLine.Product.ProductIdentifier) Select (New ProductRowScope With {.SaleOrderData = dsSaleOrder, .Manager = Me}).LoadProduct(Product)).FirstOrDefault()

                       End If
                   End If
                   ' The category is built only when ProductCategoryId is set. Otherwise it is
                   ' Nothing and no database call is made.
                   If ObjRow("ProductCategoryId") IsNot DBNull.Value Then
                       ' The category is built from columns on the line row itself; only the child
                       ' count below needs a query.
                       SaleOrderLine.ProductCategory = New JalriNo.Products.BusinessEntities.ProductCategory()
                       SaleOrderLine.ProductCategory.Id = DBManagerCommon.Cast(ObjRow("ProductCategoryId"), TypeCode.Int32, False)
                       SaleOrderLine.ProductCategory.Name = DBManagerCommon.Cast(ObjRow("Name"), TypeCode.String, False)
                       SaleOrderLine.ProductCategory.Code = DBManagerCommon.Cast(ObjRow("ProductCategoryCode"), TypeCode.String, False)
                       SaleOrderLine.ProductCategory.ProductCategoryTypeId = DBManagerCommon.Cast(ObjRow("ProductCategoryTypeId"), TypeCode.Int32, False)
                       SaleOrderLine.ProductCategory.IsBuiltIn = DBManagerCommon.Cast(ObjRow("IsBuiltIn"), TypeCode.Boolean, False)
                       SaleOrderLine.ProductCategory.AllowEditChildren = DBManagerCommon.Cast(ObjRow("AllowEditChildren"), TypeCode.Boolean, False)
                       ' ParentId reads the _ParentId column, the same column the child count
                       ' query filters on.
                       SaleOrderLine.ProductCategory.ParentId = DBManagerCommon.Cast(ObjRow("_ParentId"), TypeCode.Int32, False)

                       ' A new connection is opened for every line that has a category, so
                       ' each such line costs one database round trip. Finally closes and
                       ' disposes the connection and command even when the query fails.
                       Command = New SqlClient.SqlCommand()
                       ' The connection uses this manager's ConnString member, not the
                       ' ProductionPlant.ConnString read from the header row.
                       Command.Connection = New SqlClient.SqlConnection(ConnString)
                       Command.Connection.Open()

                       Try
                           ' Counting the categories whose _ParentId is this category's id
                           ' gives its number of direct children. A category with none gives
                           ' 0.
                           Command.CommandText = "SELECT COUNT(*) FROM tblProductCategories WHERE tblProductCategories._ParentId = @ParentId"
                           ' The category id is bound as a parameter from the string that
                           ' FormatLoadEntitieString returns, so AddWithValue infers a string type
                           ' for @ParentId.
                           Command.Parameters.AddWithValue("@ParentId", FormatLoadEntitieString(ObjRow("ProductCategoryId")))
                           ' COUNT(*) returns exactly one row, so ExecuteScalar yields a number
                           ' even for a category with no children. CInt stores that number in
                           ' Children.
                           SaleOrderLine.ProductCategory.Children = CInt(Command.ExecuteScalar())
                       Catch ex As Exception
                           Throw ex
                       Finally
                           Command.Connection.Close()
                           Command.Connection.Dispose()
                           Command.Dispose()
                       End Try
                   Else
                       SaleOrderLine.ProductCategory = Nothing
                   End If

                   ' UnitOfMeasure, CustomerPrice, DateCreated, JulianDate and PullDateTitle each
                   ' keep their default when their column is null.
                   If ObjRow("UnitOfMeasure") IsNot DBNull.Value Then
                       SaleOrderLine.UnitOfMeasure = DBManagerCommon.Cast(ObjRow("UnitOfMeasure"), TypeCode.String, False)
                   End If
                   If ObjRow("CustomerPrice") IsNot DBNull.Value Then
                       SaleOrderLine.CustomerPrice = DBManagerCommon.Cast(ObjRow("CustomerPrice"), TypeCode.Decimal, True)
                   End If
                   If ObjRow("DateCreated") IsNot DBNull.Value Then
                       SaleOrderLine.CreationDate = DBManagerCommon.Cast(ObjRow("DateCreated"), TypeCode.DateTime, False)
                   End If
                   If ObjRow("JulianDate") IsNot DBNull.Value Then
                       SaleOrderLine.JulianDate = DBManagerCommon.Cast(ObjRow("JulianDate"), TypeCode.String, True)
                   End If
                   If ObjRow("PullDateTitle") IsNot DBNull.Value Then
                       SaleOrderLine.PullDateTitle = DBManagerCommon.Cast(ObjRow("PullDateTitle"), TypeCode.String, True)
                   End If
                   If ObjRow("ProductIdentifier") IsNot DBNull.Value Then
                       ' Guid.Parse throws FormatException on text that is not a GUID.
                       SaleOrderLine.ProductIdentifier = Guid.Parse(ObjRow("ProductIdentifier").ToString())

                   End If
                   ' Each line is added only after all its fields are set, so lines appear in
                   ' table 2's row order.
                   thicSaleOrder.Lines.Add(SaleOrderLine)
               Next
               ' Each order gets its own store order list, which stays empty when table 13 has no
               ' rows for it.
               thicSaleOrder.StoreOrders = New List(Of ThinStoreOrder)
               ' Store orders are matched on OrderId only.
               For Each r As DataRow In (From d In dsSaleOrder.Tables(13)
                                         Where (CInt(d("OrderId")) = thinSaleOrder.Id))
                   Dim thinStoreOrder As New ThinStoreOrder
                   thinStoreOrder.Id = DBManagerCommon.Cast(r("StoreOrderId"), TypeCode.Int32, False)
                   thinStoreOrder.SaleOrderId = DBManagerCommon.Cast(r("OrderId"), TypeCode.Int32, False)
                   thinStoreOrder.StoreId = DBManagerCommon.Cast(r("StoreId"), TypeCode.Int32, False)
                   thinStoreOrder.Store = New ThinCustomer()
                   ' The store's customer fields mirror the header's customer block, but are read
                   ' from the store order row's columns instead.
                   thinStoreOrder.Store.Id = FormatLoadEntitieInteger(r("CustomerId"))
                   thinStoreOrder.Store.Alias = FormatLoadEntitieString(r("Alias"))
                   thinStoreOrder.Store.AccountNumber = FormatLoadEntitieString(r("CustomerAccountNumber"))
                   ' This is the same fallback as on the header: GroupId, when present, overwrites
                   ' CustomerGroupId.
                   Try
                       thinStoreOrder.Store.CustomerGroupId = FormatLoadEntitieInteger(r("CustomerGroupId"))
                   Catch ex As Exception

                   End Try
                   Try
                       thinStoreOrder.Store.CustomerGroupId = FormatLoadEntitieInteger(r("GroupId"))
                   Catch ex As Exception

                   End Try
                   thinStoreOrder.Store.Name = FormatLoadEntitieString(r("CustomerName"))
                   thinStoreOrder.Store.TransitTime1 = FormatLoadEntitieInteger(r("TransitTime1"))
                   thinStoreOrder.Store.TransitTime2 = FormatLoadEntitieInteger(r("TransitTime2"))

                   thinStoreOrder.Store.CustomerGroup = New ThinCustomerGroup()
                   ' GroupId is read here without a Try, so table 13 must have that column.
                   thinStoreOrder.Store.CustomerGroup.Id = FormatLoadEntitieInteger(r("GroupId"))
                   thinStoreOrder.Store.CustomerGroup.Name = FormatLoadEntitieString(r("CustomerGroupName"))
                   thinStoreOrder.Store.CustomerGroup.PullDateType = FormatLoadEntitieInteger(r("PullDateType"))
                   thinStoreOrder.Store.CustomerGroup.PullDateTitle = FormatLoadEntitieString(r("PullDateTitle"))
                   thinStoreOrder.Store.CustomerGroup.PullDateFormat = FormatLoadEntitieString(r("PullDateFormat"))
                   thinStoreOrder.Store.CustomerGroup.VarianceDays = New List(Of Integer)
                   ' Table 1 is scanned again for each store order. GroupId on the store row must
                   ' be filled, since CType of a null value to Integer throws.
                   For Each dr In (From CustomerGroupVariance In dsSaleOrder.Tables(1)
                                   Where (
                                       CType(CustomerGroupVariance("CustomerGroupId"), Integer) = CType(
                                           r("GroupId"), Integer)))
                       thinStoreOrder.Store.CustomerGroup.VarianceDays.Add(FormatLoadEntitieInteger(dr("VarianceTime")))
                   Next
                   thinStoreOrder.Store.CustomerGroup.AccountNumber = FormatLoadEntitieString(r("CustomerGroupAccountNumber"))
                   ' A null ProductGettingMode on the store row throws here, as it does on the
                   ' header.
                   thinStoreOrder.Store.CustomerGroup.ProductGettingMode = CType(r("ProductGettingMode"), ProductGettingMode)
                   thinStoreOrder.Store.CustomerGroup.AllocationManagerId = DBManagerCommon.Cast(r("AllocationManagerId"), TypeCode.Int32, True)

                   thinStoreOrder.PONumber = CStr(DBManagerCommon.Cast(r("PONumber"), TypeCode.String, False))

                   ' A store order with no carrier still gets an empty ThinCarrier, so Carrier
                   ' is never Nothing on a store order.
                   If r("CarrierId") Is DBNull.Value Then
                       thinStoreOrder.Carrier = New ThinCarrier()
                   Else
                       ' When CarrierId is filled, CarrierName and CarrierShortName must be filled
                       ' too, since CStr of a null column throws.
                       thinStoreOrder.Carrier = New ThinCarrier()
                       thinStoreOrder.Carrier.Id = CInt(r("CarrierId"))
                       thinStoreOrder.Carrier.Name = CStr(r("CarrierName")).Trim()
                       thinStoreOrder.Carrier.Alias = CStr(r("CarrierShortName")).Trim()
                   End If
                   ' DateCreated, DueDate and BOLAcceptedDate go through CDate, so their Cast
                   ' results must convert to dates. EstimatedDelivery is assigned as Cast returns
                   ' it.
                   thinStoreOrder.CreationDate = CDate(DBManagerCommon.Cast(r("DateCreated"), TypeCode.DateTime, False))
                   thinStoreOrder.CreatedBy = CStr(DBManagerCommon.Cast(r("CreatedBy"), TypeCode.String, False))
                   thinStoreOrder.IsTemporary = CBool(DBManagerCommon.Cast(r("IsTemporary"), TypeCode.Boolean, False))
                   thinStoreOrder.IsAllocated = CBool(DBManagerCommon.Cast(r("IsAllocated"), TypeCode.Boolean, False))
                   ' Store order totals come from the Boxes, Amount and Units columns of the row,
                   ' not from adding up the line store splits.
                   thinStoreOrder.TotalBoxes = CInt(DBManagerCommon.Cast(r("Boxes"), TypeCode.Int32, False))
                   thinStoreOrder.TotalAmount = CDec(DBManagerCommon.Cast(r("Amount"), TypeCode.Decimal, False))
                   thinStoreOrder.TotalUnits = CInt(DBManagerCommon.Cast(r("Units"), TypeCode.Int32, False))
                   thinStoreOrder.EstimatedDelivery = DBManagerCommon.Cast(r("EstimatedDelivery"), TypeCode.DateTime, False)
                   thinStoreOrder.DueDate = CDate(DBManagerCommon.Cast(r("DueDate"), TypeCode.DateTime, False))
                   thinStoreOrder.BOLAcceptedDate = CDate(DBManagerCommon.Cast(r("BOLAcceptedDate"), TypeCode.DateTime, False))
                   ' The invoice integration number is fetched with a separate call, only for
                   ' store orders that have an invoice. Otherwise both invoice fields are
                   ' Nothing.
                   If r("Invoice") IsNot DBNull.Value Then
                       thinStoreOrder.InvoiceNumber = DBManagerCommon.Cast(r("Invoice"), TypeCode.Int32, False)
                       thinStoreOrder.InvoiceIntegrationNumber = GetStoreOrderInvoiceIntegrationNumber(thinStoreOrder.Id)
                   Else
                       thinStoreOrder.InvoiceNumber = Nothing
                       thinStoreOrder.InvoiceIntegrationNumber = Nothing
                   End If

                   If r("Invoice") IsNot DBNull.Value Then
                       thinStoreOrder.InvoiceNumber = DBManagerCommon.Cast(r("Invoice"), TypeCode.Int32, False)
                       thinStoreOrder.InvoiceIntegrationNumber = GetStoreOrderInvoiceIntegrationNumber(thinStoreOrder.Id)
                   Else
                       thinStoreOrder.InvoiceNumber = Nothing
                       thinStoreOrder.InvoiceIntegrationNumber = Nothing
                   End If

                   ' A null count leaves NumberOfinvoices at its default.
                   If r("NumberOfInvoices") IsNot DBNull.Value Then
                       thinStoreOrder.NumberOfinvoices = CType(r("NumberOfInvoices"), Integer)
                   End If

                   ' Store orders are added in table 13's row order.
                   thicSaleOrder.StoreOrders.Add(thinStoreOrder)
               Next
               ' The list receives thicSaleOrder, which holds the lines and store orders.
               ' thinSaleOrder itself is not returned.
               Return thicSaleOrder
           End Function).ToList()
    End Function

#End Region


#End Region
End Class
