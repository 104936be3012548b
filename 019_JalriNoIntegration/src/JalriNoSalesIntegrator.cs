/*
 * Validates incoming integration orders, turns them into SaleOrder objects with per-store line
 * quantities, and saves them as new orders or merges them into the stored order. GetOrder goes the
 * other way and rebuilds an Order from a stored SaleOrder, and CancelSaleOrderLines sets one
 * store's boxes on one line to zero. Each public request method checks credentials first, then the
 * content type, then runs a validator. The validator resets the shared error counter, counts every
 * problem into it, and appends event items to the shared response field. Building and saving run
 * only while that counter is zero. Exceptions from building or saving are caught by the request
 * method, counted, and reported as event items.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using JalriNo.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using JalriNo.DataAccess;
using JalriNo.DataSync.Configuration;
using JalriNo.Integration.BusinessEntities;
using JalriNo.Integration.Core;
using JalriNo.Products.BusinessEntities;
using JalriNo.Products.DataAccess;
using BusinessUnit = JalriNo.Integration.BusinessEntities.BusinessUnit;

namespace JalriNo.Integration
{
    /// <summary>
    /// Combines the three data managers with the inherited ValidateUserCredentials and
    /// AddResponseItem. Requests are gated by credentials, and every problem is recorded in the
    /// response as an event item rather than thrown to the caller.
    /// </summary>
    public class JalriNoSalesIntegrator : JalriNoBaseIntegrator, ISalesIntegrator
    {
        #region Class Data Members

        /// <summary>
        /// All three managers are created once in the constructor from the same connection string
        /// and are reused for every call on this instance.
        /// </summary>
        private DBManagerSales dbManagerSales;

        private DBManagerCustomers dbManagerCustomers;

        private DBManagerProducts dbManagerProducts;

        /// <summary>
        /// Replaced at the start of each public request method and written by the validators
        /// through AddResponseItem, so a validator must only run after the calling method has
        /// created a new Response. Because this field and the counter below hold per-call state,
        /// calls on one instance must not overlap.
        /// </summary>
        private Response response;

        /// <summary>
        /// Number of fatal problems found for the current request. ValidateOrderInfo,
        /// ValidateGetOrderRequestInfo and CancelSaleOrderLines reset it to zero, and building or
        /// saving only proceeds while it stays at zero.
        /// </summary>
        private int fatalErrorsCount;

        #endregion

        /// <summary>
        /// Passes the same connection string to the sales, customer and product managers so that
        /// all lookups and saves go to one database.
        /// </summary>
        public JalriNoSalesIntegrator(String dbConnectionString)
        {
            dbManagerSales = new DBManagerSales(dbConnectionString);
            dbManagerCustomers = new DBManagerCustomers(dbConnectionString);
            dbManagerProducts = new DBManagerProducts(dbConnectionString);            
        }

        /// <summary>
        /// Forwards the lookup unchanged to the sales manager. It does not check credentials and
        /// does not touch the shared response or error counter.
        /// </summary>
        public String GetOrderIntegrationNumber(String customerAccountNumber, String poNumber, OrderType type)
        {
            return dbManagerSales.GetOrderIntegrationNumber(customerAccountNumber, poNumber, type);
        }

        /// <summary>
        /// Same pass-through as GetOrderIntegrationNumber, but for the invoice number. It uses no
        /// shared state.
        /// </summary>
        public String GetInvoiceIntegrationNumber(String customerAccountNumber, String poNumber, OrderType type)
        {
            return dbManagerSales.GetInvoiceIntegrationNumber(customerAccountNumber, poNumber, type);
        }

        #region Create Order Request Process

        /// <summary>
        /// Creation path: validate the order, build a SaleOrder, then save it with asNew set to
        /// true. SaveSaleOrder throws if an order with the same PO number already exists for the
        /// customer, and that exception becomes an event item here.
        /// </summary>
        public Response CreateSaleOrder(Request request)
        {
            response = new Response();

            // A credential failure returns at once with Succeeded left at its default and only a
            // warning item, before any content is examined.
            if (!ValidateUserCredentials(request.User))
            {
                AddResponseItem(response.EventItems, EventLogType.Warning, "Security", "User", "", "", "Invalid User Credentials.");
                return response;
            }

            // GetType() is compared for an exact match, so content whose runtime type is a
            // subclass of Order is rejected along with null.
            if (request.Content != null && request.Content.GetType() == typeof(Order))
            {
                // Resets fatalErrorsCount and fills response.EventItems. The check on the next
                // lines relies on this call having run first.
                ValidateOrderInfo((Order)request.Content);

                try
                {
                    if (this.fatalErrorsCount == 0)
                    {
                        var saleOrder = BuildSaleOrder(request.User, (Order)request.Content);
                        // The returned object is the result of SaveSaleOrderFixed, and Succeeded
                        // is set only when that result is not null.
                        saleOrder = SaveSaleOrder(saleOrder, true);

                        if (saleOrder != null)
                        {
                            response.Succeeded = true;
                            // The response carries back the request's own Order, not the saved
                            // SaleOrder.
                            response.Content = (Order)request.Content;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Exceptions from BuildSaleOrder or SaveSaleOrder, such as the duplicate-order
                    // exception, are counted and reported with their message instead of reaching
                    // the caller.
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Creation Process", "", "", "Order Builder", "There Was an exception Creating Order:\n" + ex.Message);
                }
            }
            else
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Runtime Validator", "request.Value", "", "Order Builder", "Content type is not valid for this action.");
            }
            return response;
        }

        #endregion

        #region Update Order Request Process

        /// <summary>
        /// Identical to CreateSaleOrder except that SaveSaleOrder is called with asNew set to
        /// false. The stored order must then already exist, and the built order is merged into it
        /// rather than saved as new.
        /// </summary>
        public Response UpdateSaleOrder(Request request)
        {            
            response = new Response();

            if (!ValidateUserCredentials(request.User))
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Warning, "Security", "User", "", "", "Invalid User Credentials.");
                return response;
            }

            if (request.Content != null && request.Content.GetType() == typeof(Order))
            {
                ValidateOrderInfo((Order)request.Content);

                try
                {
                    if (this.fatalErrorsCount == 0)
                    {
                        var saleOrder = BuildSaleOrder(request.User, (Order)request.Content);
                        // With asNew false, SaveSaleOrder throws when no stored order matches the
                        // PO number and customer. Otherwise it saves the result of
                        // MergeSaleOrders.
                        saleOrder = SaveSaleOrder(saleOrder, false);

                        if (saleOrder != null)
                        {
                            response.Succeeded = true;
                            response.Content = (Order)request.Content;
                        }
                    }
                }
                catch (Exception ex)
                {
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Update Process", "", "", "Order Builder",  "There Was an exception Updating Order:\n" + ex.Message);
                }
            }
            else
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Runtime Validator", "request.Value", "", "Order Builder", "Content type is not valid for this action.");
            }
            return response;
        }
        #endregion

        #region Cancel Sale Order Lines Request Process

        /// <summary>
        /// Cancels the quantity of one order line for one destination store. It does not delete the
        /// line; it sets that store's box count to zero and saves the whole order again.
        /// </summary>
        public Response CancelSaleOrderLines(Request request)
        {
            this.response = new Response();

            // This method validates inline instead of calling a validator, so it clears the
            // counter itself.
            this.fatalErrorsCount = 0;

            if (!ValidateUserCredentials(request.User))
            {
                AddResponseItem(response.EventItems, EventLogType.Warning, "Security", "User", "", "", "Invalid User Credentials.");
                return response;
            }

            if (request.Content == null || request.Content.GetType() != typeof(OrderLineCancellationRequest))
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Runtime Validator", "request.Value", "", "Order Line Cancellation", "Content type is not valid for this action.");
                return response;
            }

            // Each required field is checked in turn, and the first missing or invalid one ends
            // the call with a single error item.
            if (String.IsNullOrEmpty(((OrderLineCancellationRequest)request.Content).CustomerCode))
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Line Cancellation Process", "Request.OrderLineCancellationRequest.Customer", "", "Order Line Cancellation", "Cancellation Request Customer is not set.");
                return response;
            }

            if (String.IsNullOrEmpty(((OrderLineCancellationRequest)request.Content).DestinationLocationCode))
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Line Cancellation Process", "Request.OrderLineCancellationRequest.DestinationLocation", "", "Order Line Cancellation", "Cancellation Request Destination Location is not set.");
                return response;
            }

            if (String.IsNullOrEmpty(((OrderLineCancellationRequest)request.Content).OrderNumber))
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Line Cancellation Process", "Request.OrderLineCancellationRequest.OrderNumber", "", "Order Line Cancellation", "Cancellation Request Order number is not set.");
                return response;
            }

            // Line numbers are matched later against ExternalSequenceNumber, so zero and negative
            // values are rejected here.
            if (((OrderLineCancellationRequest)request.Content).LineNumber <= 0)
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Line Cancellation Process", "Request.OrderLineCancellationRequest.LineNumber", "", "Order Line Cancellation", "Cancellation Request Line number is not valid.");
                return response;
            }            


            var orderLineCancellationRequest = (OrderLineCancellationRequest)request.Content;

            try
            {
                // Both codes are looked up as customers; the destination store is itself a
                // customer record.
                ThinCustomer orderCustomer = dbManagerCustomers.GetThinCustomer(orderLineCancellationRequest.CustomerCode);

                ThinCustomer destinationLocation = dbManagerCustomers.GetThinCustomer(orderLineCancellationRequest.DestinationLocationCode);

                // These branches record an error but do not return, so the order lookup below
                // still runs with whatever the customer lookup returned.
                if (orderCustomer == null)
                {
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Line Cancellation Process", "Request.OrderLineCancellationRequest.Customer", orderLineCancellationRequest.CustomerCode,
                                    "Order Line Cancellation", "Customer is not Registered.");
                }
                else if (destinationLocation == null)
                {
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Line Cancellation Process", "Request.OrderLineCancellationRequest.DestinationLocation", orderLineCancellationRequest.DestinationLocationCode,
                                    "Order Line Cancellation", "Destination Location code is not registered.");
                }

                // The stored order is found by the request's order number together with the
                // resolved customer, the same key that SaveSaleOrder uses with PONumber.
                SaleOrder saleOrder = dbManagerSales.GetSaleOrder(orderLineCancellationRequest.OrderNumber, orderCustomer);

                if (saleOrder != null)
                {
                    // Takes the first stored line whose ExternalSequenceNumber equals the
                    // requested line number. A line with no store entries is reported the same way
                    // as a missing line.
                    SaleOrderLine orderLineToCancel = saleOrder.Lines.Where(line => ((ThinSaleOrderLine)line).ExternalSequenceNumber == orderLineCancellationRequest.LineNumber).ToList().FirstOrDefault();

                    if (orderLineToCancel != null && orderLineToCancel.SaleOrderLineStores != null && orderLineToCancel.SaleOrderLineStores.Count > 0)
                    {
                        // Selects the entry for the destination store by comparing StoreId with
                        // the id of the resolved destination customer.
                        ThinSaleOrderLineStore orderLineStore = orderLineToCancel.SaleOrderLineStores.Where(lineStore => lineStore.StoreId == destinationLocation.Id).ToList().FirstOrDefault();

                        if (orderLineStore != null)
                        {
                            // Only this store's Boxes is changed. The entry, its Price, and every
                            // other store on the line keep their values.
                            orderLineStore.Boxes = 0;

                            try
                            {
                                // The whole loaded order is saved back through the same
                                // SaveSaleOrderFixed call that creation and update use.
                                saleOrder = dbManagerSales.SaveSaleOrderFixed(saleOrder);

                                if (saleOrder != null)
                                {
                                    response.Succeeded = true;
                                    response.Content = orderLineCancellationRequest;
                                }
                            }
                            catch (Exception ex)
                            {
                                this.fatalErrorsCount++;
                                AddResponseItem(response.EventItems, EventLogType.Error, "Order Line Cancellation Process", "", "", "Order Line Cancellation", "There Was an exception Cancelling Order line:\n" + ex.Message);
                            }
                        }
                        else
                        {
                            // The order name used in messages is the customer code and order
                            // number joined by a dash.
                            String orderName = orderLineCancellationRequest.CustomerCode + "-" + orderLineCancellationRequest.OrderNumber;

                            String orderLineName = orderLineCancellationRequest.CustomerCode + "-" + orderLineCancellationRequest.OrderNumber + "-" + orderLineCancellationRequest.LineNumber.ToString("#000");

                            this.fatalErrorsCount++;
                            AddResponseItem(response.EventItems, EventLogType.Error, "Order Line Cancellation Process", "", "", "Order Line Cancellation", "Destination Location '" + orderLineCancellationRequest.DestinationLocationCode + "' is not set for Order Line '" + orderLineName + "'. Order: '" + orderName + "'.");
                        }
                    }
                    else
                    {
                        String orderName = orderLineCancellationRequest.CustomerCode + "-" + orderLineCancellationRequest.OrderNumber;

                        String orderLineName = orderLineCancellationRequest.CustomerCode + "-" + orderLineCancellationRequest.OrderNumber + "-" + orderLineCancellationRequest.LineNumber.ToString("#000");

                        this.fatalErrorsCount++;
                        AddResponseItem(response.EventItems, EventLogType.Error, "Order Line Cancellation Process", "", "", "Order Line Cancellation", "Order Line '" + orderLineName + "' does not exists in Order '" + orderName + "'.");
                    }
                }
                else
                {
                    String orderName = orderLineCancellationRequest.CustomerCode + "-" + orderLineCancellationRequest.OrderNumber;

                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Line Cancellation Process", "", "", "Order Line Cancellation", "Order '" + orderName + "' does not exists.");
                }


            }
            catch (Exception ex)
            {
                // Catches failures from the customer or order lookups and from anything else in
                // the block above, and records them like the save failures.
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Line Cancellation Process", "", "", "Order Line Cancellation", "There Was an exception Canceling Order line:\n" + ex.Message);
            }

            return response;
        }

        #endregion

        #region Get Order Request Process

        /// <summary>
        /// Read path: validate the request, then rebuild an Order from the stored SaleOrder. A
        /// failed lookup surfaces as an exception from BuildOrder and is turned into an error item.
        /// </summary>
        public Response GetOrder(Request request)
        {
            response = new Response();

            if (!ValidateUserCredentials(request.User))
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Warning, "Security", "User", "", "", "Invalid User Credentials.");
                return response;
            }

            // Content that is null or not exactly a GetOrderRequest skips everything and returns a
            // response that has not succeeded and has no event item.
            if (request.Content != null && request.Content.GetType() == typeof(GetOrderRequest))
            {
                ValidateGetOrderRequestInfo((GetOrderRequest)request.Content);

                try
                {
                    if (this.fatalErrorsCount == 0)
                    {
                        // BuildOrder validates the request again, so the counter is reset and
                        // rechecked inside it as well.
                        var order = BuildOrder(request.User, (GetOrderRequest)request.Content);

                        if (order != null)
                        {
                            response.Succeeded = true;
                            response.Content = order;
                        }
                    }
                }
                catch (Exception ex)
                {
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Get Order Process", "", "", "Order Builder", "There Was an exception Getting Order:\n" + ex.Message);
                }
            }
            return response;
        }

        #endregion

        #region Support Methods

        #region Order Construction from Order Request Process

        #region Sale Order From Integration

        /// <summary>
        /// Turns an integration Order into an unsaved SaleOrder. It returns null when validation
        /// finds errors or when the customer code does not resolve, and the callers treat null as
        /// not succeeded.
        /// </summary>
        private SaleOrder BuildSaleOrder(SystemUser user, Order order)
        {            
            // When called from CreateSaleOrder or UpdateSaleOrder, this second validation follows
            // one that already found no errors.
            ValidateOrderInfo(order);

            if(this.fatalErrorsCount > 0)
                return null;
            
            var saleOrder = new SaleOrder();
            saleOrder.Customer = dbManagerCustomers.GetThinCustomer(order.Customer.Code);

            if (saleOrder.Customer == null)
                return null;

            // A new SaleOrder starts with these -1 ids. On update, MergeSaleOrders starts from the
            // stored order, so the stored ids are kept instead.
            saleOrder.Id = -1;
            saleOrder.Invoice = -1;
            saleOrder.InvoiceId = -1;
            saleOrder.CreatedBy = user.UserName;
            // Every order built here is marked released, and its PO number is taken from the
            // integration order number.
            saleOrder.Released = true;
            saleOrder.PONumber = order.OrderNumber;
            saleOrder.CutoffTime = "00:00";
            saleOrder.Carrier = new ThinCarrier();

            // Only shipping and delivery dates are read, and any other reference type is ignored.
            // Validation has already rejected duplicates, so each field is set at most once; a
            // missing delivery date leaves DeliveryDate at its default.
            foreach (var dateTimeReference in order.DateTimeReferences)
            {
                if (dateTimeReference.Type == DateTimeReferenceType.ShippingDate)
                {
                    saleOrder.DueDate = dateTimeReference.Date;
                }
                else if (dateTimeReference.Type == DateTimeReferenceType.DeliveryDate)
                {
                    saleOrder.DeliveryDate = dateTimeReference.Date;
                }
            }

            // Store orders must be built before the lines, because each line gets one store entry
            // per store order. BuildStoreOrders returns null when no line has destinations.
            saleOrder.StoreOrders = BuildStoreOrders(order);

            saleOrder.Lines = BuildSaleOrderLines(order, saleOrder.StoreOrders);

            return saleOrder;
        }

        #endregion
        #region Order From Sale Order

        /// <summary>
        /// Rebuilds an integration Order from the stored SaleOrder. Missing customers, orders or
        /// lines are signalled by throwing, and GetOrder reports the exception message.
        /// </summary>
        private Order BuildOrder(SystemUser user, GetOrderRequest getOrderRequest)
        {
            ValidateGetOrderRequestInfo(getOrderRequest);

            if (this.fatalErrorsCount > 0)
                return null;

            ThinCustomer customer;
            SaleOrder saleOrder = null;
            Order order = new Order();
            order.Customer = new BusinessUnit();
            order.Vendor = new BusinessUnit();
            order.Lines = new List<OrderLine>();
            DateTimeReference dateTimeReference = null;            

            customer = dbManagerCustomers.GetThinCustomer(getOrderRequest.CustomerCode);

            if (customer == null)
            {
                // Because this throws, GetOrder records "There Was an exception Getting Order"
                // followed by this message, not a validation item.
                throw new Exception("Customer '"+getOrderRequest.CustomerCode+"' does not exists.");
            }            

            saleOrder = dbManagerSales.GetSaleOrder(getOrderRequest.OrderNumber, customer);

            if (saleOrder == null)
            {
                throw new Exception("Requested order does not exists.");
            }

            // Account number and name are trimmed on the way out; the code is then used again
            // below for a second customer lookup.
            order.Customer.Code = customer.AccountNumber.Trim();
            order.Customer.Name = customer.Name.Trim();
            order.OrderNumber = saleOrder.PONumber;
            // The vendor code is fixed to "QU", the same value the validators require on incoming
            // requests.
            order.Vendor.Code = "QU";

            order.DateTimeReferences = new List<DateTimeReference>();

            // Both date references are always emitted, even when the stored DeliveryDate was never
            // set.
            dateTimeReference = new DateTimeReference();
            dateTimeReference.Type = DateTimeReferenceType.ShippingDate;
            dateTimeReference.Date = saleOrder.DueDate;
            order.DateTimeReferences.Add(dateTimeReference);

            dateTimeReference = new DateTimeReference();
            dateTimeReference.Type = DateTimeReferenceType.DeliveryDate;
            dateTimeReference.Date = saleOrder.DeliveryDate;
            order.DateTimeReferences.Add(dateTimeReference);

            // The customer is looked up again by its trimmed account number to supply the group
            // and id that BuilOrderLines needs for item-number lookups.
            ThinCustomer orderCustomer = dbManagerCustomers.GetThinCustomer(order.Customer.Code);

            order.Lines = BuilOrderLines(saleOrder.Lines, orderCustomer);

            // An order whose stored lines list is empty is reported as an error rather than
            // returned with no lines.
            if (order.Lines.Count <= 0)
            {
                throw new Exception("Requested order lines does not exists.");
            }

            return order;
        }

        /// <summary>
        /// Maps each stored SaleOrderLine to an OrderLine. Identifiers, references, the customer's
        /// item number, and one destination quantity per store entry are filled in. Each store id
        /// is looked up as a customer to recover its code and name.
        /// </summary>
        private List<OrderLine> BuilOrderLines(List<SaleOrderLine> saleOrderLines, ThinCustomer orderCustomer)
        {
            List<OrderLine> result = new List<OrderLine>();
            OrderLine orderLine = null;
            DestinationQuantity destinationQuantity;
            ProductIdentifier productIdentifier;
            ProductReference productReference = null;
            ThinCustomer destinationLocation;

            foreach(SaleOrderLine saleOrderLine in saleOrderLines)
            {
                orderLine = new OrderLine();
                orderLine.Product = new Integration.BusinessEntities.Product();
                orderLine.Identifiers = new List<ProductIdentifier>();
                orderLine.References = new List<ProductReference>();                
                orderLine.DestinationQuantities = new List<DestinationQuantity>();
                productReference = null;

                // Price is a double and is converted to decimal through its string form, so the
                // result follows the current culture's number formatting.
                orderLine.UnitPrice = decimal.Parse(saleOrderLine.Price.ToString());
                orderLine.InnerPack = saleOrderLine.Pack;

                productIdentifier = new ProductIdentifier();
                productIdentifier.Type = ProductIdentifierType.IntegrationCode;
                // Four identifiers are always emitted in this order: integration code, SKU, UPC
                // base and vendor code. This mirrors the four types that BuildSaleOrderLines reads
                // back.
                productIdentifier.Value = saleOrderLine.IntegrationCode.Trim();
                orderLine.Identifiers.Add(productIdentifier);

                productIdentifier = new ProductIdentifier();
                productIdentifier.Type = ProductIdentifierType.Sku;
                productIdentifier.Value = saleOrderLine.SKU.Trim();
                orderLine.Identifiers.Add(productIdentifier);

                productIdentifier = new ProductIdentifier();
                productIdentifier.Type = ProductIdentifierType.UPCLabelBase;
                productIdentifier.Value = saleOrderLine.UPCBase.ToString();
                orderLine.Identifiers.Add(productIdentifier);

                productIdentifier = new ProductIdentifier();
                productIdentifier.Type = ProductIdentifierType.VendorCode;
                productIdentifier.Value = saleOrderLine.VendorCode.Trim();
                orderLine.Identifiers.Add(productIdentifier);

                orderLine.Product.Description = saleOrderLine.ProductName.Trim();
                
                // The item number is looked up by the product's Id within the order customer's
                // group and id. This is the reverse direction of GetThinProductByItemNumber, which
                // BuildSaleOrderLines uses on the way in.
                orderLine.Product.Code = dbManagerProducts.GetItemNumberByProduct(orderCustomer.CustomerGroupId, orderCustomer.Id, ((BusinessEntity)saleOrderLine.Product).Id.ToString());

                // This overwrites the InnerPack assigned a few lines above with the same Pack
                // value converted through Convert.ToDecimal.
                orderLine.InnerPack = Convert.ToDecimal(saleOrderLine.Pack);

                // Unit of measure is always FT, matching the EnumPackUnits.FT set when lines are
                // built.
                orderLine.UnitOfMeasure = UnitOfMeasure.FT;

                orderLine.LineNumber = saleOrderLine.ExternalSequenceNumber;

                orderLine.PackingContainerCode = saleOrderLine.BoxCode;
                orderLine.QuantityOrdered = saleOrderLine.Boxes;                

                // References are skipped only for null. Lines built by BuildSaleOrderLines store
                // empty strings, and those still produce a reference with an empty value.
                if (saleOrderLine.UPCBox.PullDate != null)
                {
                    productReference = new ProductReference();
                    productReference.Type = ProductReferenceType.PullDate;
                    productReference.Value = saleOrderLine.UPCBox.PullDate;
                    orderLine.References.Add(productReference);
                }

                if (saleOrderLine.UPCBox.RetailPrice != null)
                {
                    productReference = new ProductReference();
                    productReference.Type = ProductReferenceType.RetailPrice;
                    productReference.Value = saleOrderLine.UPCBox.RetailPrice;
                    orderLine.References.Add(productReference);
                }

                if (saleOrderLine.UPCBox.Name != null)
                {
                    productReference = new ProductReference();
                    productReference.Type = ProductReferenceType.ProductLabel;
                    productReference.Value = saleOrderLine.UPCBox.Name;
                    orderLine.References.Add(productReference);
                }

                if (saleOrderLine.Comments != null)
                {
                    productReference = new ProductReference();
                    productReference.Type = ProductReferenceType.SpecialInstructions;
                    productReference.Value = saleOrderLine.Comments;
                    orderLine.References.Add(productReference);
                }

                // Every store entry becomes a destination quantity, including entries whose Boxes
                // were zeroed by a cancellation or a merge.
                foreach (var saleOrderLineStore in saleOrderLine.SaleOrderLineStores)
                {
                    destinationQuantity = new DestinationQuantity();
                    destinationQuantity.DestinationLocation = new BusinessUnit();
                    // Each store id is resolved to a customer in order to output its account
                    // number and name untrimmed.
                    destinationLocation = dbManagerCustomers.GetThinCustomer(saleOrderLineStore.StoreId);
                    destinationQuantity.DestinationLocation.Code = destinationLocation.AccountNumber;
                    destinationQuantity.DestinationLocation.Name = destinationLocation.Name;
                    destinationQuantity.Price = Convert.ToDecimal(saleOrderLineStore.Price);
                    destinationQuantity.Quantity = saleOrderLineStore.Boxes;

                    orderLine.DestinationQuantities.Add(destinationQuantity);
                }

                result.Add(orderLine);
            }
            return result;
        }
        #endregion

        /// <summary>
        /// Builds one SaleOrderLine per order line whose item number resolves to a product for the
        /// order customer. Lines that do not resolve are left out with no event item. Each built
        /// line gets identifiers, references, UPC product specifications, and one store entry per
        /// store order.
        /// </summary>
        private List<SaleOrderLine> BuildSaleOrderLines(Order order, List<ThinStoreOrder> storeOrders)
        {            
            var saleOrderLines = new List<SaleOrderLine>();
            SaleOrderLine saleOrderLine = null;
            ThinProduct product = null;
            String productName = null;
            bool newLineAdded = false;

            // The order customer supplies the group and id that scope every item-number lookup in
            // the loop.
            ThinCustomer orderCustomer = dbManagerCustomers.GetThinCustomer(order.Customer.Code);

            foreach (OrderLine line in order.Lines)
            {
                productName = line.Product.Description;
                product = dbManagerProducts.GetThinProductByItemNumber(orderCustomer.CustomerGroupId, orderCustomer.Id, line.Product.Code);

                if (product != null)
                {
                    // Set before the line is built and checked at the end, so every line whose
                    // product resolves is added.
                    newLineAdded = true;

                    saleOrderLine = new SaleOrderLine();
                    // New lines start with Id and OrderId at -1. When MergeSaleOrders finds a
                    // stored line with the same ExternalSequenceNumber, it updates that stored
                    // line instead of adding this one.
                    saleOrderLine.Id = -1;
                    saleOrderLine.OrderId = -1;
                    saleOrderLine.ExternalSequenceNumber = line.LineNumber;
                    saleOrderLine.Product = product;
                    saleOrderLine.ProductName = productName;
                    saleOrderLine.BoxCode = line.PackingContainerCode;

                    // For a non-combo product the pack comes from the request. For a combo product
                    // the pack comes from the product record and the request's InnerPack is
                    // ignored. Convert.ToInt32 rounds to the nearest whole number with halves
                    // going to even, so 12.5 becomes 12.
                    if (!product.IsCombo)
                    {
                        saleOrderLine.Pack = Convert.ToInt32(line.InnerPack);
                    }
                    else
                    {
                        saleOrderLine.Pack = product.Pack;
                    }

                    // Quantity and price are copied onto the line itself; the per-store split is
                    // set in the store entries further down.
                    saleOrderLine.Boxes = Convert.ToInt32(line.QuantityOrdered);
                    saleOrderLine.Price = Convert.ToDouble(line.UnitPrice);
                    saleOrderLine.PackUnit = EnumPackUnits.FT;



                    // Every text field starts as an empty string, so a value the request leaves
                    // out is stored as "" rather than null.
                    saleOrderLine.UPCBox = new UPCLabel();
                    saleOrderLine.UPCBox.Number = "";
                    saleOrderLine.SKU = "";
                    saleOrderLine.VendorCode = "";
                    saleOrderLine.IntegrationCode = "";
                    saleOrderLine.UPCBox.PullDate = "";
                    saleOrderLine.UPCBox.RetailPrice = "";
                    saleOrderLine.UPCBox.Name = "";
                    saleOrderLine.Comments = "";

                    // Identifier types are matched one by one, and for a repeated type the last
                    // value wins. Unmatched types are ignored.
                    if (line.Identifiers != null)
                    {
                        foreach (ProductIdentifier identifier in line.Identifiers)
                        {
                            if (identifier.Type.Equals(ProductIdentifierType.UPCLabelBase))
                            {
                                saleOrderLine.UPCBox.Number = identifier.Value;
                            }
                            else if (identifier.Type.Equals(ProductIdentifierType.Sku))
                            {
                                saleOrderLine.SKU = identifier.Value;
                            }
                            else if (identifier.Type.Equals(ProductIdentifierType.VendorCode))
                            {
                                saleOrderLine.VendorCode = identifier.Value;
                            }
                            else if (identifier.Type.Equals(ProductIdentifierType.IntegrationCode))
                            {
                                saleOrderLine.IntegrationCode = identifier.Value;
                            }
                        }
                    }

                    // References follow the same last-one-wins rule. Pull date, retail price and
                    // label name go onto the shared UPCBox, and special instructions go into
                    // Comments.
                    if (line.References != null)
                    {
                        foreach (ProductReference productReference in line.References)
                        {
                            if (productReference.Type.Equals(ProductReferenceType.PullDate))
                            {
                                saleOrderLine.UPCBox.PullDate = productReference.Value;
                            }
                            else if (productReference.Type.Equals(ProductReferenceType.RetailPrice))
                            {
                                saleOrderLine.UPCBox.RetailPrice = productReference.Value;
                            }
                            else if (productReference.Type.Equals(ProductReferenceType.ProductLabel))
                            {
                                saleOrderLine.UPCBox.Name = productReference.Value;
                            }
                            else if (productReference.Type.Equals(ProductReferenceType.SpecialInstructions))
                            {
                                saleOrderLine.Comments = productReference.Value;
                            }
                        }
                    }

                    // A combo product is expanded into one ProductSpecification per recipe
                    // component, loaded from the full product record. A plain product gets a
                    // single specification for itself.
                    if (product.IsCombo)
                    {
                        Products.BusinessEntities.Product ctx = null;
                        ThinProduct upcItem = null;
                        ProductSpecification specification = null;

                        ctx = dbManagerProducts.GetProduct(product.Id);
                        
                        saleOrderLine.UPCProducts = new List<ProductSpecification>();

                        foreach (ThinRecipeComponent recipeComponent in ctx.RecipeComponents)
                        {
                            object thinObj = new object();

                            upcItem = new ThinProduct();
                            thinObj = upcItem;

                            specification = new ProductSpecification();

                            // Copies the component's recipe into a fresh ThinProduct through the
                            // object reference. The cast back reads the result, which may be the
                            // same instance or a replacement.
                            Common.DataAccess.DBManagerCommon.FillFromThinObject(recipeComponent.Recipe, ref thinObj);

                            upcItem = (ThinProduct)thinObj;
                            // The component's pack is its recipe quantity, not the line's pack.
                            upcItem.Pack = recipeComponent.Quantity;
                            specification.Product = upcItem;
                            // Every specification points to the same UPCBox object, so later
                            // changes to the line's label are seen by all of them.
                            specification.UPCLabel = saleOrderLine.UPCBox;
                            saleOrderLine.UPCProducts.Add(specification);
                        }
                    }
                    else
                    {
                        saleOrderLine.UPCProducts = new List<ProductSpecification>();
                        ProductSpecification specification = null;
                        specification = new ProductSpecification();
                        specification.Product = saleOrderLine.Product;
                        specification.UPCLabel = saleOrderLine.UPCBox;
                        saleOrderLine.UPCProducts.Add(specification);
                    }

                    // One store entry is created for every store order, whether or not this line
                    // ships to that store. When storeOrders is null or empty, the line gets no
                    // store entries.
                    if (storeOrders != null && storeOrders.Count > 0)
                    {
                        foreach (var storeOrder in storeOrders)
                        {
                            var saleOrderLineStore = new ThinSaleOrderLineStore();

                            saleOrderLineStore.StoreId = storeOrder.StoreId;

                            // Matches destinations to the store by trimmed code compared with the
                            // trimmed store account number, and uses the first match. For example,
                            // destinations "S1 " with quantity 5 and price 2.5, against stores S1
                            // and S2, give S1 Boxes 5, Price 2.5 and S2 Boxes 0, Price 0.
                            var destinationQuantities = line.DestinationQuantities.Where(destinationQuantity => destinationQuantity.DestinationLocation.Code.Trim() == storeOrder.Store.AccountNumber.Trim()).ToList();

                            if (destinationQuantities.Count > 0)
                            {
                                saleOrderLineStore.Boxes = Convert.ToInt32(destinationQuantities.FirstOrDefault().Quantity);
                                saleOrderLineStore.Price = Convert.ToDouble(destinationQuantities.FirstOrDefault().Price);
                            }
                            else
                            {
                                saleOrderLineStore.Boxes = 0;
                                saleOrderLineStore.Price = 0;
                            }

                            saleOrderLine.SaleOrderLineStores.Add(saleOrderLineStore);
                        }
                    }

                    if(newLineAdded)
                        saleOrderLines.Add(saleOrderLine);
                }                
            }
            return saleOrderLines;
        }

        /// <summary>
        /// Collects the distinct destination units across all lines and resolves each one to a
        /// store customer. It returns null when no line has any destination, and codes that do not
        /// resolve are skipped silently.
        /// </summary>
        private List<ThinStoreOrder> BuildStoreOrders(Order order)
        {
            List<ThinStoreOrder> storeOrders = new List<ThinStoreOrder>();
            ThinStoreOrder thinStoreOrder;
            ThinCustomer store;

            // Distinct compares with BusinessUnit's own equality, so whether two units with the
            // same code collapse into one entry depends on that type.
            List<BusinessUnit> stores = order.Lines.SelectMany(line => line.DestinationQuantities, (line, destinationLocation) => destinationLocation.DestinationLocation).Distinct().ToList();
            
            if(stores.Count == 0)
                return null;

            foreach (var businessUnit in stores)
            {
                // Only stores that resolve become store orders, so a line's destination with an
                // unknown code ends up with no matching store entry.
                store = dbManagerCustomers.GetThinCustomer(businessUnit.Code);

                if (store != null)
                {
                    thinStoreOrder = new ThinStoreOrder();
                    thinStoreOrder.Store = store;
                    thinStoreOrder.StoreId = store.Id;
                    storeOrders.Add(thinStoreOrder);
                }
            }
            return storeOrders;
        }

        /// <summary>
        /// Saves a built order either as new or merged into the stored order with the same PO
        /// number and customer. It throws when asNew does not match whether such an order exists.
        /// </summary>
        private SaleOrder SaveSaleOrder(SaleOrder saleOrder, bool asNew)
        {
            // Works on a deep clone, so the merge and the save never alter the object the caller
            // built.
            SaleOrder savingSaleOrder = (SaleOrder)((BusinessEntity)saleOrder).DeepClone();
            SaleOrder storedSaleOrder = dbManagerSales.GetSaleOrder(savingSaleOrder.PONumber, savingSaleOrder.Customer);

            // Create requires that no stored order exists, and update requires that one does. Both
            // cases throw, and the request method reports the message.
            if (asNew && storedSaleOrder != null)
            {
                throw new Exception("Order cannot be created because There is already created a Order with same specifications.");
            }
            else if(!asNew && storedSaleOrder == null)
            {
                throw new Exception("Order cannot be updated because it does not exists.");
            }

            SaleOrder resultSaleOrder = null;

            // Outside the create case that has just been ruled out, an existing order is always
            // merged, so the stored ids, lines and stores form the base of what is saved.
            if (storedSaleOrder != null)
            {                
                savingSaleOrder = MergeSaleOrders(savingSaleOrder, storedSaleOrder);
            }

            try
            {
                // Exceptions from the save are rethrown to the request method, which counts and
                // reports them.
                resultSaleOrder = dbManagerSales.SaveSaleOrderFixed(savingSaleOrder);
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return resultSaleOrder;
        }

        /// <summary>
        /// Merges a freshly built order into the stored one, starting from a deep clone of the
        /// stored order. Dates come from the built order, new stores are added, and matching lines
        /// (by ExternalSequenceNumber) take the built values. Stored lines absent from the built
        /// order are left unchanged, and built lines with no match are appended.
        /// </summary>
        protected SaleOrder MergeSaleOrders(SaleOrder builtSaleOrder, SaleOrder savedSaleOrder)
        {
            SaleOrder mergedSaleOrder = (SaleOrder)((BusinessEntity)savedSaleOrder).DeepClone();

            // Both dates are always taken from the built order, even when it left DeliveryDate at
            // its default.
            mergedSaleOrder.DueDate = builtSaleOrder.DueDate;
            mergedSaleOrder.DeliveryDate = builtSaleOrder.DeliveryDate;

            // A built store is added as a clone only if no stored store has the same StoreId, so
            // existing store orders are never duplicated.
            foreach (var storeOrder in builtSaleOrder.StoreOrders)
            {
                if (savedSaleOrder.StoreOrders == null)
                    savedSaleOrder.StoreOrders = new List<ThinStoreOrder>();

                var matchingStoreOrders = mergedSaleOrder.StoreOrders.Where(savedStoreOrder => savedStoreOrder.StoreId == storeOrder.StoreId).ToList();

                if (matchingStoreOrders.Count == 0)
                {
                    mergedSaleOrder.StoreOrders.Add((ThinStoreOrder)((BusinessEntity)storeOrder).DeepClone());
                }
            }            

            foreach (var builtSaleOrderLine in builtSaleOrder.Lines)
            {
                // Takes the first stored line whose ExternalSequenceNumber equals the built line's
                // number.
                SaleOrderLine matchingSaleOrderLine = mergedSaleOrder.Lines.Where(line => ((ThinSaleOrderLine)line).ExternalSequenceNumber == ((ThinSaleOrderLine)builtSaleOrderLine).ExternalSequenceNumber).ToList().FirstOrDefault();

                if (matchingSaleOrderLine != null)
                {
                    // The pack of a combo line is kept from the stored line, matching how
                    // BuildSaleOrderLines takes combo packs from the product rather than the
                    // request.
                    if (!matchingSaleOrderLine.Product.IsCombo)
                        matchingSaleOrderLine.Pack = ((ThinSaleOrderLine)builtSaleOrderLine).Pack;

                    matchingSaleOrderLine.SKU = ((ThinSaleOrderLine)builtSaleOrderLine).SKU;
                    matchingSaleOrderLine.BoxCode = ((ThinSaleOrderLine)builtSaleOrderLine).BoxCode;
                    matchingSaleOrderLine.Boxes = ((ThinSaleOrderLine)builtSaleOrderLine).Boxes;
                    matchingSaleOrderLine.Comments = ((ThinSaleOrderLine)builtSaleOrderLine).Comments;
                    // UPCBox and UPCProducts are assigned by reference from the built order, not
                    // deep-cloned.
                    matchingSaleOrderLine.UPCBox = ((ThinSaleOrderLine)builtSaleOrderLine).UPCBox;
                    matchingSaleOrderLine.ProductName = ((ThinSaleOrderLine)builtSaleOrderLine).ProductName;
                    matchingSaleOrderLine.VendorCode = ((ThinSaleOrderLine)builtSaleOrderLine).VendorCode;
                    matchingSaleOrderLine.IntegrationCode = ((ThinSaleOrderLine)builtSaleOrderLine).IntegrationCode;
                    matchingSaleOrderLine.Price = ((ThinSaleOrderLine)builtSaleOrderLine).Price;
                    matchingSaleOrderLine.UPCProducts = ((ThinSaleOrderLine)builtSaleOrderLine).UPCProducts;

                    // Each store in the merged order is reconciled for this line. If both sides
                    // have an entry, the built boxes and price are copied. If only the built side
                    // has one, a clone is added. If only the stored side has one, it is zeroed.
                    // Example: stored A:5, B:3 and built A:7 give A:7, B:0.
                    foreach (var storeOrder in mergedSaleOrder.StoreOrders)
                    {
                        var builtSaleOrderLineStore = builtSaleOrderLine.SaleOrderLineStores.Where(built => built.StoreId == storeOrder.StoreId).ToList().FirstOrDefault();

                        var savedSaleOrderLineStore = matchingSaleOrderLine.SaleOrderLineStores.Where(saved => saved.StoreId == storeOrder.StoreId).ToList().FirstOrDefault();

                        if (builtSaleOrderLineStore != null && savedSaleOrderLineStore != null)
                        {
                            savedSaleOrderLineStore.Boxes = builtSaleOrderLineStore.Boxes;
                            savedSaleOrderLineStore.Price = builtSaleOrderLineStore.Price;
                        }
                        else if (builtSaleOrderLineStore != null && savedSaleOrderLineStore == null)
                        {                            
                            matchingSaleOrderLine.SaleOrderLineStores.Add((ThinSaleOrderLineStore)((BusinessEntity)builtSaleOrderLineStore).DeepClone());
                        }
                        else if (builtSaleOrderLineStore == null && savedSaleOrderLineStore != null)
                        {
                            // The stored entry is kept with zero boxes and price rather than
                            // removed, so the store still appears on the line.
                            savedSaleOrderLineStore.Boxes = 0;
                            savedSaleOrderLineStore.Price = 0;
                        }
                    }
                }
                else
                {
                    // A new line gets a zero entry for every merged store it lacks, so stores
                    // added by earlier orders appear on it too.
                    foreach (var storeOrder in mergedSaleOrder.StoreOrders)
                    {
                        var builtSaleOrderLineStore = builtSaleOrderLine.SaleOrderLineStores.Where(built => built.StoreId == storeOrder.StoreId).ToList().FirstOrDefault();

                        if (builtSaleOrderLineStore == null)
                            builtSaleOrderLine.SaleOrderLineStores.Add(new ThinSaleOrderLineStore { Boxes = 0, Price = 0, StoreId = storeOrder.StoreId });
                    }

                    // The built line is appended as is, with its -1 ids, and it is not cloned.
                    mergedSaleOrder.Lines.Add(builtSaleOrderLine);
                }
            }
            return mergedSaleOrder;
        }

        #endregion

        #region Order Request Validation

        /// <summary>
        /// Resets the counter and checks an incoming order. A wrong vendor code, an unknown
        /// customer, or an empty lines collection ends the check early. Order number and date
        /// problems accumulate, and then each line is checked.
        /// </summary>
        private void ValidateOrderInfo(Order order)
        {
            this.fatalErrorsCount = 0;

            // The vendor code must equal the fixed value "QU". Any other value, including null,
            // fails, and nothing else is checked.
            if (order.Vendor.Code != "QU")
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation", "Order.Vendor.Code", order.Vendor.Code, "Order Builder", "Vendor Code is not valid.");
                return;
            }

            // The customer must resolve. Otherwise the later steps, which read its group and id,
            // cannot run.
            var jobCustomer = dbManagerCustomers.GetThinCustomer(order.Customer.Code);
            if (jobCustomer == null)
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation", "Order.Customer.Code", order.Customer.Code, "Order Builder", "Customer is not approved on '" + order.Vendor.Code + "'.");
                return;
            }

            // Null and empty order numbers both fail here. Checking continues so that date
            // problems are reported in the same response.
            if (String.IsNullOrEmpty(order.OrderNumber))
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation", "Order.OrderNumber", order.OrderNumber, "Order Builder", "Order Number is not valid.");
            }

            if (order.DateTimeReferences == null || order.DateTimeReferences.Count == 0)
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation", "Order.DateTimeReferences", "", "Order Builder", "Date Time References are missing or not valid.");
            }
            else 
            {
                // Exactly one shipping date is required, and its year must be after 2000. A
                // default DateTime (year 1) fails, as does any date in 2000 itself.
                var shippingDateReferences = order.DateTimeReferences.Where(date => date.Type == DateTimeReferenceType.ShippingDate).ToList();

                if (shippingDateReferences.Count == 0)
                {
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation", "Order.DateTimeReferences",
                                    "", "Order Builder", "Shipping Date Reference is missing or not valid.");
                }
                else if (shippingDateReferences.Count > 1)
                {
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation", "Order.DateTimeReferences",
                                    "", "Order Builder", "Shipping Date Reference was specified more than once.");
                }
                else if (shippingDateReferences.FirstOrDefault().Date.Year <= 2000)
                {
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation",
                                    "Order.DateTimeReferences.ShippingDate", shippingDateReferences.FirstOrDefault().Date.ToShortDateString(),
                                    "Order Builder", "Shipping Date is not valid.");
                }

                // A delivery date is optional. If one is given it must appear only once, and the
                // same year rule as the shipping date applies.
                var deliveryDateReferences = order.DateTimeReferences.Where(date => date.Type == DateTimeReferenceType.DeliveryDate).ToList();

                if (deliveryDateReferences.Count > 1)
                {
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation", "Order.DateTimeReferences",
                                    "", "Order Builder", "Delivery Date Reference was specified more than once.");
                }
                else if (deliveryDateReferences.Count > 0)
                {
                    if (deliveryDateReferences.FirstOrDefault().Date.Year <= 2000)
                    {
                        this.fatalErrorsCount++;
                        AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation",
                                        "Order.DateTimeReferences.DeliveryDate", deliveryDateReferences.FirstOrDefault().Date.ToShortDateString(),
                                        "Order Builder", "Delivery Date is not valid.");
                    }    
                }
            }

            // An order without lines returns here, so line validation only ever sees a non-empty
            // collection.
            if (order.Lines == null || order.Lines.Count == 0)
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation", "Order.Lines", "", "Order Builder", "Order Lines collection is empty.");
                return;
            }

            ValidateOrderLinesInfo(order);
        }

        /// <summary>
        /// Checks each line: a unique line number, destinations present, a non-negative inner pack,
        /// a product code that resolves for the order customer, and destination customers that
        /// exist and resolve the same item number to the same product code. Every problem is
        /// counted, and nothing returns early.
        /// </summary>
        private void ValidateOrderLinesInfo(Order order)
        {
            String lineProductCode = null;
            String lineProductStoreCode = null;

            // Resolved again here for its group and id. ValidateOrderInfo has already ensured it
            // exists.
            ThinCustomer jobCustomer = dbManagerCustomers.GetThinCustomer(order.Customer.Code);

            foreach (OrderLine orderLine in order.Lines)
            {
                List<OrderLine> matchingLines;

                // Every occurrence of a repeated line number is reported, so two lines numbered 3
                // produce two errors.
                matchingLines = order.Lines.Where(line => line.LineNumber == orderLine.LineNumber).ToList();

                if (matchingLines.Count > 1)
                {
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Lines Info Validation", "Order.Lines[" + order.Lines.IndexOf(orderLine) + "].LineNumber", orderLine.LineNumber.ToString(), "Order Builder", "Order Line Number must be unique in Order Lines Collection.");
                }

                if (orderLine.DestinationQuantities == null || orderLine.DestinationQuantities.Count == 0)
                {
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Lines Info Validation", "Order.Lines[" + order.Lines.IndexOf(orderLine) + "].DestinationQuantities", "", "Order Builder", "Order Line Destination Quantities have not been Set.");
                }

                // Zero is allowed; only a negative inner pack is rejected.
                if (orderLine.InnerPack < 0)
                {
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Lines Info Validation", "Order.Lines[" + order.Lines.IndexOf(orderLine) + "].InnerPack", orderLine.InnerPack.ToString(), "Order Builder", "Inner Pack is not valid.");
                }

                if (orderLine.Product == null || String.IsNullOrEmpty(orderLine.Product.Code))
                {
                    this.fatalErrorsCount++;
                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Lines Info Validation", "Order.Lines[" + order.Lines.IndexOf(orderLine) + "].Product", "", "Order Builder", "Order Line Product has not been Set.");
                }
                else
                {
                    // The item number is resolved to a product code within the order customer's
                    // group and id, and an empty result is counted as an error. That code is also
                    // the reference value for the per-store check below.
                    lineProductCode = dbManagerProducts.GetJalriNoProductCodeByItemNumber(jobCustomer.CustomerGroupId, jobCustomer.Id, orderLine.Product.Code);

                    if (String.IsNullOrEmpty(lineProductCode))
                    {
                        this.fatalErrorsCount++;
                        AddResponseItem(response.EventItems, EventLogType.Error, "Order Lines Info Validation", "Order.Lines[" + order.Lines.IndexOf(orderLine) + "].Product.Code", orderLine.Product.Code,
                                        "Order Builder", "Product '" + orderLine.Product.Code + "' is approved for customer '" + order.Customer.Code + "' on '" + order.Vendor.Code.ToString() + "'.");
                    }

                    // Each destination must have a code that resolves to a customer, and a
                    // non-negative quantity. When the line's product code resolved, the same item
                    // number must also resolve, for that store's group and id, to the same product
                    // code after trimming.
                    if (orderLine.DestinationQuantities != null && orderLine.DestinationQuantities.Count > 0)
                    {
                        foreach (DestinationQuantity destinationQuantity in orderLine.DestinationQuantities)
                        {
                            if (destinationQuantity.DestinationLocation == null || String.IsNullOrEmpty(destinationQuantity.DestinationLocation.Code))
                            {
                                this.fatalErrorsCount++;
                                AddResponseItem(response.EventItems, EventLogType.Error, "Order Lines Info Validation", "Order.Lines[" + order.Lines.IndexOf(orderLine) + "].DestinationQuantities[" + orderLine.DestinationQuantities.IndexOf(destinationQuantity) + "]", "", "Order Builder", "Order Line Product Destination Customer has not been Set.");
                            }
                            else
                            {
                                ThinCustomer storeCustomer = dbManagerCustomers.GetThinCustomer(destinationQuantity.DestinationLocation.Code);

                                if (storeCustomer == null)
                                {
                                    this.fatalErrorsCount++;
                                    AddResponseItem(response.EventItems, EventLogType.Error, "Order Lines Info Validation", "Order.Lines[" + order.Lines.IndexOf(orderLine) + "].DestinationQuantities[" + orderLine.DestinationQuantities.IndexOf(destinationQuantity) + "].Customer.Code", destinationQuantity.DestinationLocation.Code, "Order Builder", "Order Line Product Destination Customer is not approved by '" + order.Vendor.Code.ToString() + "'.");
                                }
                                else
                                {
                                    // The per-store product check is skipped when the line's
                                    // product code did not resolve, since that has already been
                                    // reported.
                                    if (!String.IsNullOrEmpty(lineProductCode))
                                    {
                                        lineProductStoreCode = dbManagerProducts.GetJalriNoProductCodeByItemNumber(storeCustomer.CustomerGroupId, storeCustomer.Id, orderLine.Product.Code);
                                        
                                        if (String.IsNullOrEmpty(lineProductStoreCode))
                                        {
                                            this.fatalErrorsCount++;
                                            AddResponseItem(response.EventItems, EventLogType.Error, "Order Lines Info Validation", "Order.Lines["
                                                                + order.Lines.IndexOf(orderLine) + "].DestinationQuantities["
                                                                + orderLine.DestinationQuantities.IndexOf(destinationQuantity) + "]", "",
                                                            "Order Builder", "Product '" + orderLine.Product.Code + "' is not set for customer '" + destinationQuantity.DestinationLocation.Code + "' in JalriNo.");
                                        }
                                        else if (lineProductStoreCode.Trim() != lineProductCode.Trim())
                                        {
                                            // The store resolves the item number to a different
                                            // product code than the order customer does, so the
                                            // line is rejected rather than guessing which product
                                            // is meant.
                                            this.fatalErrorsCount++;
                                            AddResponseItem(response.EventItems, EventLogType.Error, "Order Lines Info Validation", "Order.Lines["
                                                            + order.Lines.IndexOf(orderLine) + "].DestinationQuantities["
                                                            + orderLine.DestinationQuantities.IndexOf(destinationQuantity) + "]", "",
                                                            "Order Builder", "Product '" + orderLine.Product.Code + "' has multiple definitions.");
                                        }
                                    }

                                    if (destinationQuantity.Quantity < 0)
                                    {
                                        this.fatalErrorsCount++;
                                        AddResponseItem(response.EventItems, EventLogType.Error, "Order Lines Info Validation", "Order.Lines[" + order.Lines.IndexOf(orderLine) + "].DestinationQuantities["
                                                                + orderLine.DestinationQuantities.IndexOf(destinationQuantity) + "].Quantity",
                                                        destinationQuantity.Quantity.ToString(), "Order Builder", "Destination quantity is not valid.");
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // QuantityOrdered is only checked when the line has no destinations, a
                        // case that has already been reported as missing destination quantities.
                        if (orderLine.QuantityOrdered < 0)
                        {
                            this.fatalErrorsCount++;
                            AddResponseItem(response.EventItems, EventLogType.Error, "Order Lines Info Validation", "Order.Lines[" + order.Lines.IndexOf(orderLine) + "].QuantityOrdered",
                                            orderLine.QuantityOrdered.ToString(), "Order Builder", "Quantity Ordered is not valid.");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Resets the counter and checks a read request. An unknown customer returns at once; a
        /// missing order number and a wrong vendor code are each counted without stopping.
        /// </summary>
        private void ValidateGetOrderRequestInfo(GetOrderRequest getOrderRequest)
        {
            this.fatalErrorsCount = 0;
            
            // Unlike ValidateOrderInfo, the customer is checked before the vendor code, so an
            // unknown customer hides a wrong vendor code.
            var jobCustomer = dbManagerCustomers.GetThinCustomer(getOrderRequest.CustomerCode);
            
            if (jobCustomer == null)
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation", "Order.Customer.Code", getOrderRequest.CustomerCode, "Order Builder", "Customer is not approved on '" + getOrderRequest.VendorCode + "'.");
                return;
            }

            if (String.IsNullOrEmpty(getOrderRequest.OrderNumber))
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation", "Order.OrderNumber", getOrderRequest.OrderNumber, "Order Builder", "Order Number is not valid.");
            }

            // The same fixed vendor code "QU" as incoming orders is required here, and it is the
            // value BuildOrder writes back into Order.Vendor.Code.
            if (getOrderRequest.VendorCode != "QU")
            {
                this.fatalErrorsCount++;
                AddResponseItem(response.EventItems, EventLogType.Error, "Order Info Validation", "Order.Vendor.Code", getOrderRequest.VendorCode, "Order Builder", "Vendor Code is not valid.");
            }            
        }

        #endregion

        #endregion
    }
}
