/*
 * Saves shipment proposals and status changes to SQL databases picked by configured connection
 * string names, publishes saved order lines to a Service Bus topic, and exchanges proposals with a
 * remote command endpoint over HTTP. SaveOrdersRequest saves each proposal through the proposal
 * repository, stamps the returned id on the order, then passes the whole batch to
 * SendOrderLineRequestedNew, which reloads each line's status rows and posts them as one JSON
 * message. AccessToLE logs in to the remote endpoint for a token, sorts proposals into new, edit
 * and unlock groups, and drives SendProposalOrderLE and LockUnLockProposal with that token. Each
 * remote call blocks on its continuations, so it returns only after the response has been handled.
 * Initialize creates the two repositories, and every method shares them.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Diagnostics;
using System.Dynamic;
using System.Linq;
using System.Net.Http;
using System.Text;
using JalriNo.Application.Core;
using JalriNo.BusinessEntities;
using JalriNo.Domain.Shipping.Entities;
using JalriNo.Enums;
using JalriNo.Infra.Data.Shipping;
using JalriNo.Infra.ServiceBus;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;

using Microsoft.ServiceBus.Messaging;
using Newtonsoft.Json;

namespace JalriNo.Application.Shipping
{
    /// <summary>
    /// Application service over two repositories of the same generic type, one for proposals and
    /// one for changes. The constructor runs Initialize, so both repositories exist before any
    /// public method is called.
    /// </summary>
    public class ShippingService : Service, IShippingService
    {
        /// <summary>
        /// Writes ShipmentProposal rows through Save and SaveSync.
        /// </summary>
        protected ShippingRepository<ShipmentProposal> shippingRepository;
        /// <summary>
        /// Saves ShipmentChange rows and serves the read queries: status rows by id, pending
        /// statuses, cause texts, company endpoints and user emails.
        /// </summary>
        protected ShippingRepository<ShipmentChange> shippingChangeRepository;
        /// <summary>
        /// Read once per instance; when the app setting is absent the built-in address is used, and
        /// every HTTP call in this class posts to it.
        /// </summary>
        private string endpoint = ConfigurationManager.AppSettings["endpointLE"] ?? "http://www.leservice.example/LEWinWebServiceCommand/WinWebServiceCommand.svc/ExecuteCommandStream";


        /// <summary>
        /// The base constructor stores the connection string name first, because Initialize builds
        /// both repositories from it.
        /// </summary>
        public ShippingService(string ConnectionStringName)
            : base(ConnectionStringName)
        {
            Initialize();
        }

        /// <summary>
        /// Declared with new, so it hides the base method; a call made through a base-typed
        /// reference runs only the base version and leaves the repositories unset.
        /// </summary>
        public new void Initialize()
        {
            /// Inicializar objetos de Dominio:
            base.Initialize();

            // Both repositories point at the same connection string name as the base service.
            shippingRepository = new ShippingRepository<ShipmentProposal>(base.ConnectionStringName);
            shippingChangeRepository = new ShippingRepository<ShipmentChange>(base.ConnectionStringName);
        }

        /// <summary>
        /// Saves each proposal in the database named by ConnectionStringName and sets GlobalId only
        /// when the save returns a non-empty id and SendTo has text; other orders keep their
        /// previous GlobalId. Publishing runs once, after every save.
        /// </summary>
        public void SaveOrdersRequest(List<ShipmentProposal> ordersRequest)
        {
            List<Guid> guids = new List<Guid>();

            List<Domain.Shipping.Entities.ProposalLE> ListProposalLE = new List<Domain.Shipping.Entities.ProposalLE>();
            // One SqlDatabase is built before the loop and reused for every save.
            SqlDatabase banner_database = new SqlDatabase(ConfigurationManager.ConnectionStrings[this.ConnectionStringName].ConnectionString);
            foreach (var order in ordersRequest)
            {
                Guid globalId;
                // Left-pads Item to three characters: 7 becomes "007" and 42 becomes "042". A
                // value that is already padded is three long by the second check, so it is never
                // padded twice. Three or more digits stay as they are.
                var paddedItem = order.Item.ToString();
                if (paddedItem.Length == 1) { paddedItem = "00" + paddedItem; }
                if (paddedItem.Length == 2) { paddedItem = "0" + paddedItem; }
                var ps = ListProposalLE.FirstOrDefault(p => p.PONumber == order.OrderNumber && p.Item == paddedItem && p.UC.Trim() == order.UC.Trim());
                    globalId = shippingRepository.Save(order, banner_database);
                if (globalId != Guid.Empty && !string.IsNullOrEmpty(order.SendTo))
                {
                    // SendTo is compared in upper case, so "uc" and "UC" both pick the UC code,
                    // "UP" picks the UP code, and any other value is used itself.
                    if (order.SendTo.ToUpper() == "UC")
                    {
                        var companyCode = order.UC.ToUpper().Trim();
                    }
                    else if (order.SendTo.ToUpper() == "UP")
                    {
                        var companyCode = order.UP.ToUpper().Trim();
                    }
                    else
                    {
                        var companyCode = order.SendTo.ToUpper().Trim();
                    }

                    // SendOrderLineRequestedNew reads GlobalId.Value for every order, so this
                    // assignment is what gives it an id to look up.
                    order.GlobalId = globalId;
                }
            }
            // Receives every order in the list, including any that got no id. A null GlobalId
            // makes .Value throw there; the catch in that method ends the send and nothing is
            // published.
            SendOrderLineRequestedNew(ordersRequest);


        }
        /// <summary>
        /// For each order it ensures the topic and a subscription named after SendTo exist, reloads
        /// the order's status rows by GlobalId, copies DateUP and Customer onto them, and keeps the
        /// first row. All kept rows then go out together as one message.
        /// </summary>
        private void SendOrderLineRequestedNew(List<ShipmentProposal> ordersRequest) {
            try
            {
                SqlDatabase banner_database = new SqlDatabase(ConfigurationManager.ConnectionStrings[this.ConnectionStringName].ConnectionString);
                List<ShipmentProposal> shipmentsMessages = new List<ShipmentProposal>();
                List<ShipmentProposal> sps = new List<ShipmentProposal>();
                // The topic name and Service Bus connection string come from app settings. A
                // missing topic name makes ToString throw, and the catch below handles that.
                var topicName = System.Configuration.ConfigurationManager.AppSettings["shipmentDataTopicName"];
                var connectionString = System.Configuration.ConfigurationManager.AppSettings["Microsoft.ServiceBus.ConnectionString"];
                TopicManager tm = new TopicManager(topicName.ToString());
                // The result is discarded; existence is checked again inside the loop.
                tm.TopicExists(connectionString);
                foreach (ShipmentProposal order in ordersRequest) {

                    if (!tm.TopicExists(connectionString))
                    {
                        tm.CreateTopic(connectionString);
                    }

                    // Subscriptions are keyed by each order's SendTo, so orders aimed at different
                    // targets may each need their own subscription.
                    if (!tm.TopicSubscriptionExists(order.SendTo, connectionString))
                    {
                        tm.CreateTopicSubscription(order.SendTo, connectionString);
                    }
                    // Reassigned on every pass, so after the loop it holds only the last order's
                    // rows.
                    shipmentsMessages = shippingChangeRepository.GetOrderLineShipmentStatusById(order.GlobalId.Value);
                    foreach (var ob in shipmentsMessages)
                    {
                        ob.DateUP = order.DateUP;
                        ob.Customer = order.Customer;
                    }
                    // Only the first status row of each order is batched. An order with no rows
                    // makes index 0 throw ArgumentOutOfRangeException, and nothing is sent.
                    sps.Add(shipmentsMessages[0]);

                }
                var messageId = Guid.NewGuid().ToString();
                // With an empty ordersRequest the list stays empty, so the method returns before
                // building a message.
                if (shipmentsMessages.Count == 0) return;

                // The batch is serialized as a single JSON array. ContentType is set from
                // ContentTypeMessage.Order so consumers can tell which kind of payload it is.
                var brokeredMessage = new BrokeredMessage(JsonConvert.SerializeObject(sps));
                brokeredMessage.ContentType = ContentTypeMessage.Order.ToString();
                brokeredMessage.MessageId = messageId;

                // An empty string is passed where SendOrderLineRequested passes the company code.
                tm.TopicMessage(brokeredMessage, string.Empty, connectionString);

            }
            catch (Exception ex)
            {
                // Only the message text is traced. The exception never reaches the caller, so
                // SaveOrdersRequest completes even when publishing fails.
                Trace.TraceError(ex.Message);
            }
        }
        /// <summary>
        /// Saves the same change into two fixed databases in turn. An exception in the first save
        /// propagates and stops the second. The list always holds two entries, so the count check
        /// always passes.
        /// </summary>
        public void SaveReceivedOrderLinesShipmentLE(ShipmentChange shipmentChange)
        {
            List<String> companiesCodeList = new List<string>();
            
            companiesCodeList.Add("FarmConnection");
            companiesCodeList.Add("JalriNoGR");

            if (companiesCodeList.Count > 0)
            {
                foreach (var companyCode in companiesCodeList)
                {
                    // A connection string name missing from configuration makes the indexer return
                    // null, and reading ConnectionString then throws NullReferenceException.
                    SqlDatabase banner_database = new SqlDatabase(ConfigurationManager.ConnectionStrings[companyCode].ConnectionString);
                    shippingChangeRepository.Save(shipmentChange, banner_database);
                }

            }
        }
        /// <summary>
        /// Chooses target databases by Responsible: "GR" picks the GR database. "UC" picks the
        /// other database unless UP is "GR", in which case nothing is saved. Any other value, null
        /// included, picks the other database. All comparisons are exact and case-sensitive.
        /// </summary>
        public void SaveReceivedOrderLinesShipmentCentral(ShipmentProposal shipmentProposal)
        {
            List<String> companiesCodeList = new List<string>();
            
            if (shipmentProposal.Responsible== "GR")
            {
                companiesCodeList.Add("JalriNoGR");
            }
            else if (shipmentProposal.Responsible == "UC")
            {
                if (shipmentProposal.UP != "GR")
                    companiesCodeList.Add("FarmConnection");
            }
            else {
                companiesCodeList.Add("FarmConnection");
            }

            // An empty list means no save and no error.
            if (companiesCodeList.Count > 0)
            {
                foreach (var companyCode in companiesCodeList)
                {
                    SqlDatabase banner_database = new SqlDatabase(ConfigurationManager.ConnectionStrings[companyCode].ConnectionString);
                    // Uses SaveSync, whereas SaveOrdersRequest uses Save.
                    shippingRepository.SaveSync(shipmentProposal, banner_database);
                }

            }
            
            

            
        }

        /// <summary>
        /// Single-order publish: ensures the topic and a subscription named companyCode exist,
        /// loads status rows for statusId, stamps SendTo and Customer on each row, and sends one
        /// message per row routed by companyCode. Errors are traced, not rethrown.
        /// </summary>
        protected void SendOrderLineRequested(Guid statusId, string companyCode, ShipmentProposal shipmentOrder)
        {
            try
            {
                SqlDatabase banner_database = new SqlDatabase(ConfigurationManager.ConnectionStrings[this.ConnectionStringName].ConnectionString);
                List<ShipmentProposal> shipmentsMessages = new List<ShipmentProposal>();

                var topicName = System.Configuration.ConfigurationManager.AppSettings["shipmentDataTopicName"];
                var connectionString = System.Configuration.ConfigurationManager.AppSettings["Microsoft.ServiceBus.ConnectionString"];
                TopicManager tm = new TopicManager(topicName.ToString());
                tm.TopicExists(connectionString);

                if (!tm.TopicExists(connectionString))
                {
                    tm.CreateTopic(connectionString);
                }

                if (!tm.TopicSubscriptionExists(companyCode, connectionString))
                {
                    tm.CreateTopicSubscription(companyCode, connectionString);
                }

                shipmentsMessages = shippingChangeRepository.GetOrderLineShipmentStatusById(statusId);
                // Every message from one call shares this id.
                var messageId = Guid.NewGuid().ToString();
                // With no rows the topic and subscription have still been ensured, but nothing is
                // sent.
                if (shipmentsMessages.Count == 0) return;
                foreach (var shipmentOrderMessage in shipmentsMessages)
                {
                    shipmentOrderMessage.SendTo = companyCode;
                    shipmentOrderMessage.Customer = shipmentOrder.Customer;
                    var brokeredMessage = new BrokeredMessage(JsonConvert.SerializeObject(shipmentOrderMessage));
                    brokeredMessage.ContentType = ContentTypeMessage.Order.ToString(); 
                    brokeredMessage.MessageId = messageId;

                    // Here companyCode is passed as the routing argument; the batch variant passes
                    // an empty string.
                    tm.TopicMessage(brokeredMessage, companyCode, connectionString);
                }

            }
            catch (Exception ex)
            {
                Trace.TraceError(ex.Message);
            }            
        }

        /// <summary>
        /// Reads pending status rows from the fixed GR connection string. An empty result is
        /// swapped for a fresh empty list; a null result from the repository would throw at Count.
        /// </summary>
        public List<OrderLineStatuses> getOrderLinesShipmentCentralPending() {
            
            List<OrderLineStatuses> sending = new List<OrderLineStatuses>();
            DataTable dt = new DataTable();
            string companyCode = "";

            companyCode = "JalriNoGR";

            SqlDatabase banner_database = new SqlDatabase(ConfigurationManager.ConnectionStrings[companyCode].ConnectionString);
            sending = shippingChangeRepository.GetOrderlineStatusBymessage(banner_database);
            var messageId = Guid.NewGuid().ToString();
            if (sending.Count == 0) return new List<OrderLineStatuses>();

            return sending;
        }

        /// <summary>
        /// Converts each cause's RequestCauseId with Convert.ToInt32 and asks the GR database for
        /// the matching texts. With no causes, no query runs and an empty list comes back. A null
        /// Causes collection throws at Count.
        /// </summary>
        public List<string> GetRequestCauses(ShipmentProposal DataMessage)
        {
            List<string> sending = new List<string>();
            string companyCode = "";

            companyCode = "JalriNoGR";
            
            List<int> companiesCodeList = new List<int>();
            SqlDatabase banner_database = new SqlDatabase(ConfigurationManager.ConnectionStrings[companyCode].ConnectionString);
            if (DataMessage.Causes.Count > 0)
            {
                for (var i = 0; i < DataMessage.Causes.Count; i++)
                {
                    // Convert.ToInt32 returns 0 for a null object and throws FormatException for
                    // non-numeric text.
                    companiesCodeList.Add(Convert.ToInt32(DataMessage.Causes[i].RequestCauseId));
                }


                sending = shippingChangeRepository.GetCausesBymessage(banner_database, companiesCodeList);
            }
            var messageId = Guid.NewGuid().ToString();
            if (sending.Count == 0) return new List<string>();

            return sending;
        }

        /// <summary>
        /// Passes db and CompanyCode straight to the change repository.
        /// </summary>
        public String GetServicePath(string db, string CompanyCode) {
            
            return shippingChangeRepository.GetEnpointCompany(db, CompanyCode);
        }
        
        /// <summary>
        /// Passes both filters straight to the repository.
        /// </summary>
        public List<string> GetUsersEmail(string Type, string Order){
            List<string> sending = new List<string>();
            return shippingChangeRepository.GetUsersEmail( Type,  Order);
        }
        /// <summary>
        /// Passes the work order straight to the repository.
        /// </summary>
        public List<UsersEmail> UsersWorkOrders(string WorkOrder)
        {
            List<UsersEmail> sending = new List<UsersEmail>();
            return shippingChangeRepository.users(WorkOrder);
        }

        /// <summary>
        /// Logs in with the user and password from app settings, then sorts the orders and sends
        /// new, edited and unlocked proposals using the returned token. Returns the proposals the
        /// endpoint sends back, or an empty list when the login response is empty or has no d
        /// member.
        /// </summary>
        public List<Domain.Shipping.Entities.ProposalLE> AccessToLE(List<ShipmentProposal> ordersRequest)
        {
            List<Guid> guids = new List<Guid>();
            List<Domain.Shipping.Entities.ProposalLE> ListProposalLE = new List<Domain.Shipping.Entities.ProposalLE>();
            try
            {
                string userLE = System.Configuration.ConfigurationManager.AppSettings["userLE"];
                string pwLE = System.Configuration.ConfigurationManager.AppSettings["pwLE"];

                using (var client = new HttpClient())
                {
                    // The body is a single-quoted JSON-like string. JsonConvert.ToString with a
                    // single-quote delimiter escapes the user and password, so quotes inside them
                    // cannot break the body. Each login carries a fresh Id.
                    var content = new StringContent("{'Session':{}, 'ServiceName':'SecurityService','MethodName':'Login','Params':[{'Name':'User','Value':{'Id':'" + Guid.NewGuid().ToString() + "', 'ObjectState':0, 'UserName': " + JsonConvert.ToString(userLE, '\'') + ", 'Password':" + JsonConvert.ToString(pwLE, '\'') + "},'Type':'System.Collections.Generic.List`1[UserCredentials]','SerializedValue':true}], 'GenericParams':null, 'Args':null, 'FullName': '', 'Serialized':true, 'SerializerType':'GalviNor.Core.Serialization.JsonSerializer, GalviNor.Core.Serialization'}", Encoding.UTF8, "text/plain");

                    string token = "";

                    // The outer Wait blocks until the continuation ends, and the continuation
                    // waits on the inner read. An exception thrown while handling the response is
                    // therefore wrapped twice in AggregateException, which is why the catch reads
                    // InnerException.InnerException.
                    client.PostAsync(new Uri(endpoint), content)
                        .ContinueWith(
                            (res) =>
                            {
                                res.Result.Content.ReadAsStringAsync().ContinueWith(
                                    (x) =>
                                    {
                                        string response = x.Result;
                                        if (!string.IsNullOrEmpty(response))
                                        {
                                            // The response holds a d member whose value is itself
                                            // a JSON string, so it is parsed a second time. A
                                            // non-null Exception member aborts with
                                            // HttpRequestException.
                                            dynamic ds = JsonConvert.DeserializeObject<ExpandoObject>(response);
                                            if (ds.d != null)
                                            {
                                                var deserealize = JsonConvert.DeserializeObject<ExpandoObject>(ds.d);
                                                if (deserealize.Exception != null)
                                                {
                                                    throw new HttpRequestException(deserealize.Exception);
                                                }

                                                // The login result's Value is the token handed to
                                                // the send and lock calls.
                                                token = deserealize.Value;

                                                List<ShipmentProposal> editProposals = new List<ShipmentProposal>();
                                                List<ShipmentProposal> newProposals = new List<ShipmentProposal>();
                                                List<ShipmentProposal> unlockProposals = new List<ShipmentProposal>();

                                                // Orders without GlobalId are new. Status 4 goes to
                                                // both edit and unlock. Statuses 1, 2 and 3 go to
                                                // unlock only. Orders with an id and any other
                                                // status are skipped. Example: A with no id, B with
                                                // status 4 and C with status 2 give new=[A],
                                                // edit=[B], unlock=[B,C].
                                                foreach (ShipmentProposal order in ordersRequest)
                                                {
                                                    if (!order.GlobalId.HasValue)
                                                    {
                                                        newProposals.Add(order);
                                                    }
                                                    else if (order.RequestStatus == 4)
                                                    {
                                                        unlockProposals.Add(order);
                                                        editProposals.Add(order);
                                                    }
                                                    else if (order.RequestStatus == 1 || order.RequestStatus == 2 || order.RequestStatus == 3)
                                                    {
                                                        unlockProposals.Add(order);
                                                    }
                                                }

                                                if (newProposals.Count > 0)
                                                {
                                                    // This replaces the list, so it must run before the
                                                    // edit step, which appends with AddRange.
                                                    ListProposalLE = this.SendProposalOrderLE(newProposals, token, "ProposeOrders", null);
                                                }

                                                if (editProposals.Count > 0)
                                                {
                                                    // The ids come from unlockProposals, not
                                                    // editProposals, so in the example both B and C are
                                                    // unlocked before B is edited.
                                                    List<Guid> editIds = new List<Guid>();
                                                    foreach (ShipmentProposal proposal in unlockProposals)
                                                    {
                                                        editIds.Add(proposal.GlobalId.Value);
                                                    }
                                                    this.LockUnLockProposal(editIds, token, "UnLockProposal");
                                                    // SendProposalOrderLE locks the ids the endpoint
                                                    // returns, so edited proposals come back locked.
                                                    ListProposalLE.AddRange(this.SendProposalOrderLE(editProposals, token, "EditProposeOrders", unlockProposals));
                                                }

                                                // The final unlock runs after the edit step, so in
                                                // the example B and C end unlocked even though the
                                                // edit locked B.
                                                if (unlockProposals.Count > 0)
                                                {
                                                    List<Guid> unlockIds = new List<Guid>();
                                                    foreach (ShipmentProposal proposal in unlockProposals)
                                                    {
                                                        unlockIds.Add(proposal.GlobalId.Value);
                                                    }
                                                    this.LockUnLockProposal(unlockIds, token, "UnLockProposal");
                                                }
                                            }
                                        }

                                    }
                                    ).Wait();

                            }
                        )
                        .Wait();
                };
            }
            catch (Exception ex)
            {

                throw new Exception(ex.InnerException.InnerException.Message);
            }

            // Results from the new and edit steps, in that order.
            return ListProposalLE;
        }

        /// <summary>
        /// Rejects an empty token before any request. Converts the orders with
        /// ShipmentProposalToLE, posts them under methodName, maps each returned item to a
        /// ProposalLE, then locks every returned id. Exceptions come back with the two
        /// AggregateException layers removed, as in AccessToLE.
        /// </summary>
        public List<Domain.Shipping.Entities.ProposalLE> SendProposalOrderLE(List<ShipmentProposal> ordersRequest, string token, string methodName, List<ShipmentProposal> unlockProposals)
        {
            List<Guid> guids = new List<Guid>();
            List<Domain.Shipping.Entities.ProposalLE> ListProposalLE = new List<Domain.Shipping.Entities.ProposalLE>();

            if (token == "") { throw new Exception("User no logged"); };
            try
            {
                var proposalsToLE = ShipmentProposalToLE(ordersRequest);
                var propList = JsonConvert.SerializeObject(proposalsToLE);
                using (var client = new HttpClient())
                {

                    var values = new List<Object>();
                    // The serialized proposal list is inserted as a raw JSON array, while
                    // methodName and token are escaped as quoted strings.
                    var content = new StringContent("{'Session':{}, 'ServiceName':'ShippingService','MethodName':" + JsonConvert.ToString(methodName, '\'') + ",'Params':[ {'Name':'token', 'Value':" + JsonConvert.ToString(token, '\'') + "}, {'Name':'proposals','Value':" + propList + ",'Type':'System.Collections.Generic.List`1[Proposal]','SerializedValue':true}], 'GenericParams':null, 'Args':null, 'FullName': '', 'Serialized':true, 'SerializerType':'GalviNor.Core.Serialization.JsonSerializer, GalviNor.Core.Serialization'}", Encoding.UTF8, "text/plain");
                    client.PostAsync(new Uri(endpoint), content)
                        .ContinueWith(
                            (res) =>
                            {
                                
                                res.Result.Content.ReadAsStringAsync().ContinueWith(
                                    (x) =>
                                    {
                                        string response = x.Result;
                                        if (!string.IsNullOrEmpty(response))
                                        {
                                            dynamic ds = JsonConvert.DeserializeObject<ExpandoObject>(response);
                                            if (ds.d != null)
                                            {

                                                var deserealize = JsonConvert.DeserializeObject<ExpandoObject>(ds.d);

                                                    // Items are read before the Exception member is
                                                    // checked. A response that carries both still
                                                    // throws, and the caller never receives the list.
                                                    values = deserealize.Value;
                                                    List<Domain.Shipping.Entities.ProposalLE> proposalLEList = new List<Domain.Shipping.Entities.ProposalLE>();

                                                    if (values != null)
                                                    {
                                                        foreach (dynamic val in values)
                                                        {
                                                            Domain.Shipping.Entities.ProposalLE pLE = new Domain.Shipping.Entities.ProposalLE();
                                                            // Each item is read as a dictionary. Id, Item,
                                                            // PONumber, UC, UP, Boxes and FlightDate must be
                                                            // present or a KeyNotFoundException is thrown;
                                                            // IdPedido is set only when present and non-null.
                                                            var valu = (IDictionary<String, Object>)val;
                                                            var id = valu["Id"];

                                                            pLE.Id = new Guid(id.ToString());
                                                            if (valu.FirstOrDefault(p => p.Key == "IdPedido").Value != null)
                                                            { 
                                                                pLE.IdPedido = valu["IdPedido"].ToString();
                                                            }
                                                            pLE.Item = valu["Item"].ToString();
                                                            pLE.PONumber = valu["PONumber"].ToString();
                                                            pLE.UC = valu["UC"].ToString();
                                                            pLE.UP = valu["UP"].ToString();
                                                            pLE.Boxes = Convert.ToInt32(valu["Boxes"]);
                                                            // The cast works only when the JSON parser produced
                                                            // a DateTime or null for FlightDate.
                                                            pLE.FlightDate = (DateTime?)valu["FlightDate"];
                                                            ListProposalLE.Add(pLE);
                                                            guids.Add(new Guid(id.ToString()));
                                                        }
                                                    }


                                                    if (deserealize.Exception != null)
                                                    {
                                                        throw new HttpRequestException(deserealize.Exception.InnerMessages);
                                                    }
                                                    // Both branches lock the same returned ids with
                                                    // LockProposal.
                                                    if (methodName == "EditProposeOrders")
                                                    {
                                                        LockUnLockProposal(guids, token, "LockProposal");
                                                    }
                                                    else {
                                                        this.LockUnLockProposal(guids, token, "LockProposal");
                                                    }

                                            }
                                        }

                                    }
                                    ).Wait();

                            }
                        )
                        .Wait();
                };
            }
            catch (Exception ex)
            {

                throw new Exception(ex.InnerException.InnerException.Message);
            }

            return ListProposalLE;
        }

        /// <summary>
        /// Posts the ids under methodName; callers pass LockProposal or UnLockProposal. Nothing is
        /// returned: the parsed Value stays local, so the method signals failure only by throwing.
        /// </summary>
        public void LockUnLockProposal(List<Guid> guids, string token, string methodName)
        {
            if (token == "") { throw new Exception("User no logged"); }
            try
            {
                var propList = JsonConvert.SerializeObject(guids);
                using (var client = new HttpClient())
                {
                    // The serialized id array is wrapped in quotes, so it is sent as a string,
                    // unlike the raw array in SendProposalOrderLE. The token parameter uses a
                    // lowercase value key.
                    var content = new StringContent("{'Session':{}, 'ServiceName':'ShippingService','MethodName':" + JsonConvert.ToString(methodName, '\'') + ",'Params':[ {'Name':'token', 'value':" + JsonConvert.ToString(token, '\'') + "}, {'Name':'Ids','Value':'" + propList + "','Type':'System.Collections.Generic.List`1[Guid]','SerializedValue':true}], 'GenericParams':null, 'Args':null, 'FullName': '', 'Serialized':true, 'SerializerType':'GalviNor.Core.Serialization.JsonSerializer, GalviNor.Core.Serialization'}", Encoding.UTF8, "text/plain");

                    bool Value = false;

                    client.PostAsync(new Uri(endpoint), content)
                        .ContinueWith(
                            (res) =>
                            {
                                res.Result.Content.ReadAsStringAsync().ContinueWith(
                                    (x) =>
                                    {
                                        string response = x.Result;
                                        if (!string.IsNullOrEmpty(response))
                                        {
                                            dynamic ds = JsonConvert.DeserializeObject<ExpandoObject>(response);
                                            if (ds.d != null)
                                            {

                                                var deserealize = JsonConvert.DeserializeObject<ExpandoObject>(ds.d);

                                                // A non-null Exception member becomes an
                                                // HttpRequestException carrying its InnerMessages.
                                                if (deserealize.Exception != null)
                                                {
                                                    throw new HttpRequestException(deserealize.Exception.InnerMessages);
                                                }

                                                Value = deserealize.Value;

                                            }
                                        }

                                    }
                                    ).Wait();

                            }
                        )
                        .Wait();
                };
            }
            catch (Exception ex)
            {

                // Rethrows with the top-level exception's message rather than unwrapping the two
                // AggregateException layers as the other remote calls do.
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Maps each proposal to the remote shape: Id from GlobalId, so it is null for new
        /// proposals, and FlightDate from RequestedDate. UC is trimmed but UP is not, so a null UC
        /// throws. Item is padded to three characters the same way as in SaveOrdersRequest, so 5
        /// becomes "005".
        /// </summary>
        public List<Domain.Shipping.Entities.ProposalLE> ShipmentProposalToLE(List<ShipmentProposal> ordersRequest)
        {
            List<Domain.Shipping.Entities.ProposalLE> ListProposalLE = new List<Domain.Shipping.Entities.ProposalLE>();
            Domain.Shipping.Entities.ProposalLE pLE;
            foreach (ShipmentProposal sp in ordersRequest)
            {
                
                pLE = new Domain.Shipping.Entities.ProposalLE();
                pLE.Id = sp.GlobalId;
                pLE.Boxes = sp.Boxes;
                pLE.FlightDate = sp.RequestedDate;
                pLE.UC = sp.UC.Trim();
                pLE.UP = sp.UP;
                pLE.PONumber = sp.OrderNumber;



                var paddedItem = sp.Item.ToString();
                if (paddedItem.Length == 1) { paddedItem = "00" + paddedItem; }
                if (paddedItem.Length == 2) { paddedItem = "0" + paddedItem; }

                pLE.Item = paddedItem;
                ListProposalLE.Add(pLE);
            }
            return ListProposalLE;
        }



    }
}
