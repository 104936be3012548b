using Microsoft.CSharp.RuntimeBinder;
using Microsoft.ServiceBus;
using Microsoft.ServiceBus.Messaging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Runtime.Serialization;
using System.Text;
using System.Threading;
using System.Xml;
using JalriNo.Infra.Common;

namespace JalriNo.Infra.ServiceBus
{
    /// <summary>
    /// Wrapper class for interaction with Azure Service Bus Topics.
    /// </summary>
    public class TopicManager
    {
        private TopicClient topicClient;
        private const int maxMessageSizeInBytes = 256000;  // 256 KBytes (max Queue Message Size) 
        private const short maxTrials = 4;
        private Dictionary<string, BrokeredMessage> lockedMessages; // Tracking messages locally
        private const string serviceBusConnStringKey = "Microsoft.ServiceBus.ConnectionString";
        private string connectionString = string.Empty;
        /// <summary>
        /// Constructor that receives the Topic Name.
        /// </summary>
        /// <param name="topicName">Service Bus Topic to work width.</param>
        /// <param name="connectionStringTopic">Connection String for Azure Service Bus. Value is loaded from connectionString parameter if available, in other case it's retrieved form Web.config.</param>
        public TopicManager(string topicName, string connectionStringTopic = null)
        {
            this.TopicName = topicName;
            //set Mark MessageAsCompletedOnReceive false by default,
            this.MarkMessageAsCompletedOnReceive = false;
            // Initialize tracked Messages dictionary for this instance
            this.lockedMessages = new Dictionary<string, BrokeredMessage>();
            // Load ConnectionString
            if (connectionStringTopic != null)
            {
                this.connectionString = connectionStringTopic;
            }
            else
            {
                if (string.IsNullOrWhiteSpace(ConfigurationManager.AppSettings[serviceBusConnStringKey]))
                    throw new Exception(string.Format("{0} not found in AppSettings section", serviceBusConnStringKey));

                this.connectionString = ConfigurationManager.AppSettings[serviceBusConnStringKey].ToString();
            }
        }

        /// <summary>
        /// Gets or sets the Topic Name.
        /// </summary>
        public string TopicName { get; set; }

        /// <summary>
        /// Gets or sets a value indicating if the Receive Message is automatically to be completed from Queue server.
        /// The default value for this property is false.
        /// </summary>
        public bool MarkMessageAsCompletedOnReceive { get; set; }

        /// <summary>
        /// Function to Create a new Topic.
        /// </summary>
        public void CreateTopic()
        {
            // Configure Azure Service Bus Topic
            TopicDescription td = new TopicDescription(this.TopicName);
            td.MaxSizeInMegabytes = 5120;
            td.DefaultMessageTimeToLive = new TimeSpan(5, 0, 0);

            // Get the namespace manager programatically from connection string.
            NamespaceManager namespaceManager = NamespaceManager.CreateFromConnectionString(this.connectionString); 

            Trace.WriteLine("Creating Topic '{0}'...", this.TopicName);
            if (namespaceManager.TopicExists(this.TopicName))
            {
                throw new Exception(string.Format("Topic '{0}' Already exists.", this.TopicName));
            }

            // Create Azure Service Bus Topic
            namespaceManager.CreateTopic(td);
            
            Trace.WriteLine("Topic '{0}' Created.", this.TopicName);
        }

        /// <summary>
        /// Function to Create a new Topic.
        /// </summary>
        /// <param name="connectionString">Connection String for Azure Service Bus.</param>
        public void CreateTopic(string connectionString)
        {
            // Configure Azure Service Bus Topic
            TopicDescription td = new TopicDescription(this.TopicName);
            td.MaxSizeInMegabytes = 5120;
            td.DefaultMessageTimeToLive = new TimeSpan(5, 0, 0);

            // Get the namespace manager programatically from connection string.
            NamespaceManager namespaceManager = NamespaceManager.CreateFromConnectionString(connectionString);

            Trace.WriteLine("Creating Topic '{0}'...", this.TopicName);
            if (namespaceManager.TopicExists(this.TopicName))
            {
                throw new Exception(string.Format("Topic '{0}' Already exists.", this.TopicName));
            }

            // Create Azure Service Bus Topic
            namespaceManager.CreateTopic(td);
            
            Trace.WriteLine("Topic '{0}' Created.", this.TopicName);
        }

        /// <summary>
        /// Function to Close the Topic Client.
        /// </summary>
        public void CloseTopic()
        {
            if (topicClient != null && !this.topicClient.IsClosed)
                this.topicClient.Close();
        }

        /// <summary>
        /// Function to check if a Topic exists.
        /// </summary>
        /// <returns>True if Topic exists, False in other case.</returns>
        public bool TopicExists()
        {
            // Get the namespace manager programatically from connection string.
            NamespaceManager namespaceManager = NamespaceManager.CreateFromConnectionString(this.connectionString);

            return namespaceManager.TopicExists(this.TopicName);
        }

        /// <summary>
        /// Function to check if a Topic exists.
        /// </summary>
        /// <param name="connectionString">Connection String for Azure Service Bus.</param>
        /// <returns>True if Topic exists, False in other case.</returns>
        public bool TopicExists(string connectionString)
        {
            // Get the namespace manager programatically from connection string.
            NamespaceManager namespaceManager = NamespaceManager.CreateFromConnectionString(connectionString);

            return namespaceManager.TopicExists(this.TopicName);
        }

        /// <summary>
        /// Function to remove a Topic.
        /// </summary>
        public void RemoveTopic()
        {
            // Get the namespace manager programatically from connection string.
            NamespaceManager namespaceManager = NamespaceManager.CreateFromConnectionString(this.connectionString);

            Trace.WriteLine("Removing Topic '{0}'...", this.TopicName);
            if (!namespaceManager.TopicExists(this.TopicName))
            {
                throw new Exception(string.Format("Topic '{0}' does not exists.", this.TopicName));
            }

            // Delete Azure Service Bus Topic.
            namespaceManager.DeleteTopic(this.TopicName);
           
            Trace.WriteLine("Topic '{0}' Removed.", this.TopicName);
        }

        /// <summary>
        /// Function to remove a Topic.
        /// </summary>
        /// <param name="connectionString">Connection String for Azure Service Bus.</param>
        public void RemoveTopic(string connectionString)
        {
            // Get the namespace manager programatically from connection string.
            NamespaceManager namespaceManager = NamespaceManager.CreateFromConnectionString(connectionString);

            Trace.WriteLine("Removing Topic '{0}'...", this.TopicName);
            if (!namespaceManager.TopicExists(this.TopicName))
            {
                throw new Exception(string.Format("Topic '{0}' does not exists.", this.TopicName));
            }

            // Delete Azure Service Bus Topic.
            namespaceManager.DeleteTopic(this.TopicName);

            Trace.WriteLine("Topic '{0}' Removed.", this.TopicName);
        }

        /// <summary>
        /// Function to Create a Topic Subscription.
        /// </summary>
        /// <param name="destination">Topic subscription Name.</param>
        public void CreateTopicSubscription(string destination)
        {
            // Get the namespace manager programatically from connection string.
            NamespaceManager namespaceManager = NamespaceManager.CreateFromConnectionString(this.connectionString);

            // Create Subscription Rules
            var filter = new SqlFilter(string.Format("Destination='{0}'", destination == null ? null : destination.Replace("'", "''")));
            // Create Azure Service Bus Topic subscription
            namespaceManager.CreateSubscription(this.TopicName, destination, filter);
        }

        /// <summary>
        /// Function to Create a Topic Subscription.
        /// </summary>
        /// <param name="destination">Topic subscription Name.</param>
        /// <param name="connectionString">Connection String for Azure Service Bus.</param>
        public void CreateTopicSubscription(string destination, string connectionString)
        {
            // Get the namespace manager programatically from connection string.
            NamespaceManager namespaceManager = NamespaceManager.CreateFromConnectionString(connectionString);

            // Create Subscription Rules
            var filter = new SqlFilter(string.Format("Destination='{0}'", destination == null ? null : destination.Replace("'", "''")));
            // Create Azure Service Bus Topic subscription
            namespaceManager.CreateSubscription(this.TopicName, destination, filter);
        }

        /// <summary>
        /// Function to remove a Topic Subscription.
        /// </summary>
        /// <param name="destination">Topic subscription Name.</param>
        public void RemoveTopicSubscription(string destination)
        {
            // Get the namespace manager programatically from connection string.
            NamespaceManager namespaceManager = NamespaceManager.CreateFromConnectionString(this.connectionString);

            namespaceManager.DeleteSubscription(this.TopicName, destination);
        }

        /// <summary>
        /// Function to remove a Topic Subscription.
        /// </summary>
        /// <param name="destination">Topic subscription Name.</param>
        /// <param name="connectionString">Connection String for Azure Service Bus.</param>
        public void RemoveTopicSubscription(string destination, string connectionString)
        {
            // Get the namespace manager programatically from connection string.
            NamespaceManager namespaceManager = NamespaceManager.CreateFromConnectionString(connectionString);

            namespaceManager.DeleteSubscription(this.TopicName, destination);
        }

        /// <summary>
        /// Function to check if a Topic Subscription exists.
        /// Also creates the "AllMessages" subscription if it does not exist.
        /// </summary>
        /// <param name="destination">Topic subscription Name.</param>
        /// <returns>True if subscription exists, False in other case.</returns>
        public bool TopicSubscriptionExists(string destination)
        {
            // Get the namespace manager programatically from connection string.
            NamespaceManager namespaceManager = NamespaceManager.CreateFromConnectionString(this.connectionString);

            if (!namespaceManager.SubscriptionExists(this.TopicName, "AllMessages"))
                namespaceManager.CreateSubscription(this.TopicName, "AllMessages");

            return namespaceManager.SubscriptionExists(this.TopicName, destination);
        }

        /// <summary>
        /// Function to check if a Topic Subscription exists.
        /// </summary>
        /// <param name="destination">Topic subscription Name.</param>
        /// <param name="connectionString">Connection String for Azure Service Bus.</param>
        /// <returns>True if subscription exists, False in other case.</returns>
        public bool TopicSubscriptionExists(string destination, string connectionString)
        {
            // Get the namespace manager programatically from connection string.
            NamespaceManager namespaceManager = NamespaceManager.CreateFromConnectionString(connectionString);

            return namespaceManager.SubscriptionExists(this.TopicName, destination);
        }

        /// <summary>
        /// Function to send a message to the Topic.
        /// </summary>
        /// <param name="message">Message to send it's in Topic.</param>
        /// <param name="destination">Topic subscription Name where the message is received.</param>
        /// <param name="ContentJson">Value that indicates if the queue is serialized into json or not</param>
        public void TopicMessage(BrokeredMessage message, string destination, bool? ContentJson = null)
        {
            if (topicClient == null)
                topicClient = TopicClient.CreateFromConnectionString(connectionString, this.TopicName);

            // Send message to Topic

            Trace.WriteLine("Sending message to Topic...");

            try
            {
                //Set Message Compression
                message = TryCompressMessage(message, ContentJson);

                message.Properties.Add("EnqueuedTimeUtc", DateTime.UtcNow);
                message.Properties.Add("Destination", destination);
                topicClient.Send(message);
            }
            catch (MessageSizeExceededException ex)
            {
                Trace.WriteLine(string.Format("Error: {0}.", ex.Message));
                throw;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("Error queuing Message: {0}", ex.Message));
                throw new Exception(string.Format("Error queuing Message: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Function to send a message to the Topic.
        /// </summary>
        /// <param name="message">Message to send it's in Topic.</param>
        /// <param name="destination">Topic subscription Name where the message is received.</param>
        /// <param name="connectionString">Connection String for Azure Service Bus.</param>
        /// <param name="ContentJson">Value that indicates if the queue is serialized into json or not</param>
        public void TopicMessage(BrokeredMessage message, string destination, string connectionString, bool? ContentJson = null)
        {
            if (connectionString != this.connectionString)
            {
                TopicManager other = new TopicManager(this.TopicName, connectionString);
                try { other.TopicMessage(message, destination, ContentJson); }
                finally { other.CloseTopic(); }
                return;
            }

            if (topicClient == null)
                topicClient = TopicClient.CreateFromConnectionString(connectionString, this.TopicName);

            // Send message to Topic

            Trace.WriteLine("Sending message to Topic...");

            try
            {
                //Set Message Compression
                message = TryCompressMessage(message, ContentJson);

                message.Properties.Add("EnqueuedTimeUtc", DateTime.UtcNow);
                message.Properties.Add("Destination", destination);
                topicClient.Send(message);
            }
            catch (MessageSizeExceededException ex)
            {
                Trace.WriteLine(string.Format("Error: {0}.", ex.Message));
                throw;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("Error queuing Message: {0}", ex.Message));
                throw new Exception(string.Format("Error queuing Message: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Function to send a message to the Topic.
        /// </summary>
        /// <param name="message">Message to send it's in Topic.</param>
        public void TopicMessage(string message, Dictionary<string, object> messagePropierties = null)
        {
            if (topicClient == null)
                topicClient = TopicClient.CreateFromConnectionString(connectionString, this.TopicName);

            // Send message to Topic

            Trace.WriteLine("Sending message to Topic...");
            BrokeredMessage compressMessage = null;
            try
            {
                //Set Message Compression
                compressMessage = TryCompressMessage(message, messagePropierties);

                topicClient.Send(compressMessage);
            }
            catch (MessageSizeExceededException ex)
            {
                Trace.WriteLine(string.Format("Error: {0}.", ex.Message));
                throw;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("Error queuing Message: {0}", ex.Message));
                throw new Exception(string.Format("Error queuing Message: {0}", ex.Message));
            }            
        }

        /// <summary>
        /// Function to receive a Message from a Topic.
        /// </summary>
        /// <param name="destination">Topic subscription Name where the message is sent.</param>
        /// <returns>Received message.</returns>
        public BrokeredMessage ReceiveMessage(string destination)
        {
            SubscriptionClient topicSubscriptionClient = SubscriptionClient.CreateFromConnectionString(this.connectionString, this.TopicName, destination);

            // Receive message from subscription.
            Console.WriteLine("Receiving message from Topic...");
            BrokeredMessage receivedMessage = null;
            try
            {
                receivedMessage = topicSubscriptionClient.Receive(TimeSpan.FromSeconds(10));

                if (receivedMessage != null)
                {
                    Trace.WriteLine(string.Format("Message received: Id = {0}", receivedMessage.MessageId));
                    // Uncompress Message Body
                    BrokeredMessage compressMessage = TryUncompressMessage(receivedMessage);
                    if (compressMessage != null)
                    {
                        // Explicit complete message from queue.
                        receivedMessage.Complete();
                        // Remove Message from dictionary as completed
                        if (lockedMessages.ContainsKey(receivedMessage.MessageId)) lockedMessages.Remove(receivedMessage.MessageId);
                        
                        //Finally assign uncompress body
                        receivedMessage = compressMessage;
                    }
                    else
                    {
                        string id = receivedMessage.MessageId;
                        receivedMessage.Abandon();
                        throw new Exception(string.Format("There is a problem With Message '{0}'", id));
                    }
                    
                }
            }
            catch (MessagingException e)
            {
                if (!e.IsTransient)
                {
                    Console.WriteLine(e.Message);
                    throw;
                }
                this.HandleTransientErrors(e);
            }
            return receivedMessage;
        }

        /// <summary>
        /// Function to receive a Message from a Topic.
        /// </summary>
        /// <param name="destination">Topic subscription Name where the message is sent.</param>
        /// <param name="connectionString">Connection String for Azure Service Bus.</param>
        /// <returns>Received message.</returns>
        public BrokeredMessage ReceiveMessage(string destination, string connectionString)
        {
            SubscriptionClient topicSubscriptionClient = SubscriptionClient.CreateFromConnectionString(connectionString, this.TopicName, destination);

            // Receive message from subscription.
            Console.WriteLine("Receiving message from Topic...");
            BrokeredMessage receivedMessage = null;
            try
            {
                receivedMessage = topicSubscriptionClient.Receive(TimeSpan.FromSeconds(10));

                if (receivedMessage != null)
                {
                    Trace.WriteLine(string.Format("Message received: Id = {0}", receivedMessage.MessageId));
                    // Uncompress Message Body
                    BrokeredMessage compressMessage = TryUncompressMessage(receivedMessage);
                    if (compressMessage != null)
                    {
                        // Explicit complete message from queue.
                        receivedMessage.Complete();
                        // Remove Message from dictionary as completed
                        if (lockedMessages.ContainsKey(receivedMessage.MessageId)) lockedMessages.Remove(receivedMessage.MessageId);

                        //Finally assign uncompress body
                        receivedMessage = compressMessage;
                    }
                    else
                    {
                        string id = receivedMessage.MessageId;
                        receivedMessage.Abandon();
                        throw new Exception(string.Format("There is a problem With Message '{0}'", id));
                    }

                }
            }
            catch (MessagingException e)
            {
                if (!e.IsTransient)
                {
                    Console.WriteLine(e.Message);
                    throw;
                }
                this.HandleTransientErrors(e);
            }
            return receivedMessage;
        }

        /// <summary>
        /// Function to receive a Message from a Topic.
        /// </summary>
        /// <param name="callBack">Call back delegate.</param>
        /// <param name="destination">Topic subscription Name where the message is sent.</param>
        public void BeginReceiveMessage(Action<BrokeredMessage> callBack, string destination)
        {
            SubscriptionClient topicSubscriptionClient = SubscriptionClient.CreateFromConnectionString(this.connectionString, this.TopicName, destination);

            // Receive message from subscription.
            OnMessageOptions option = new OnMessageOptions();
            option.AutoComplete = false;
            // should be less than the lock duration.
            option.AutoRenewTimeout = TimeSpan.FromMinutes(1);
            
            topicSubscriptionClient.OnMessage(callBack, option);
            
        }

        /// <summary>
        /// Function to receive a Message from a Topic.
        /// </summary>
        /// <param name="callBack">Call back delegate.</param>
        /// <param name="destination">Topic subscription Name where the message is sent.</param>
        /// <param name="connectionString">Connection String for Azure Service Bus.</param>
        public void BeginReceiveMessage(Action<BrokeredMessage> callBack, string destination, string connectionString)
        {
            SubscriptionClient topicSubscriptionClient = SubscriptionClient.CreateFromConnectionString(connectionString, this.TopicName, destination);

            // Receive message from subscription.
            OnMessageOptions option = new OnMessageOptions();
            option.AutoComplete = false;
            // should be less than the lock duration.
            option.AutoRenewTimeout = TimeSpan.FromMinutes(1);

            topicSubscriptionClient.OnMessage(callBack, option);

        }

        /// <summary>
        /// The passed message will be marked as completed and complete queue operation.
        /// </summary>
        /// <param name="messageId">Id of the message.</param>
        public bool CompleteMessage(string messageId)
        {
            if (this.lockedMessages.ContainsKey(messageId))
            {
                try
                {
                    this.lockedMessages[messageId].Complete();
                    this.lockedMessages.Remove(messageId);
                }
                catch (MessageLockLostException)
                {
                    /*
                     * The lock on the message timed-out (because it was not completed within the specified lock duration)
                     * and was re-delivered to the client that called Complete, which causes the "Unexpected
                     * server response received in reply to the message transfer. Expected 'Accepted' outcome.  Received 'Rejected' outcome.
                    */
                    throw;
                }
                catch (Exception)
                {
                    throw;
                }
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// The message is unlocked and available for re-processing.
        /// </summary>
        /// <param name="messageId">Id of the message.</param>
        public bool AbandonMessage(string messageId)
        {
            if (this.lockedMessages.ContainsKey(messageId))
            {
                this.lockedMessages[messageId].Abandon();
                this.lockedMessages.Remove(messageId);
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Transient errors happen when the remote service is temporarily unavailable or 
        /// while it is throttling client activity. Clients should back off, wait, and retry the operation.
        /// Currently this function waits 2 sec.
        /// </summary>
        /// <param name="e">MessagingException</param>
        private void HandleTransientErrors(MessagingException e)
        {
            Trace.WriteLine(e.Message);

            Thread.Sleep(2000);
        }

        /// <summary>
        /// Function to Compress a message body.
        /// </summary>
        /// <param name="message">Initial message body.</param>
        /// <param name="ContentJson">Value that indicates if the queue is serialized into json or not</param>
        /// <returns>BrokeredMessage with set Message body.</returns>
        private BrokeredMessage TryCompressMessage(BrokeredMessage message, bool? ContentJson=null)
        {
            BrokeredMessage compressMessage = null;
            string jsonString;
            try
            {
                if (!string.IsNullOrEmpty(message.ContentType))
                {
                    Type typeMsg = Type.GetType(message.ContentType);
                    if (typeMsg != null)
                    {
                        Stream bodyMessage = message.Clone().GetBody<Stream>();
                        DataContractSerializer deserializer = new DataContractSerializer(typeMsg);
                        XmlDictionaryReader xmlReader = XmlDictionaryReader.CreateBinaryReader(bodyMessage, XmlDictionaryReaderQuotas.Max);
                        dynamic bodyObject = deserializer.ReadObject(xmlReader);
                        jsonString = JsonConvert.SerializeObject(bodyObject);

                        if (message.Size > maxMessageSizeInBytes || (Encoding.ASCII.GetByteCount(jsonString) > TopicManager.maxMessageSizeInBytes))
                        {
                            Trace.WriteLine("Trying to compress message body.");
                            compressMessage = new BrokeredMessage((GZip.CompressContent(jsonString)));
                            compressMessage.MessageId = message.MessageId;
                            compressMessage.ContentType = message.ContentType;
                            compressMessage.Properties.Add("Compression", "GZip");
                        }
                        else
                        {
                            if (ContentJson.HasValue && ContentJson.Value)
                            {
                                compressMessage = new BrokeredMessage(jsonString);
                                compressMessage.MessageId = message.MessageId;
                                compressMessage.ContentType = message.ContentType;
                                compressMessage.Properties.Add("Format", "Json");
                            }
                            else
                            {
                                compressMessage = message;
                            }
                        }

                        foreach (KeyValuePair<string, object> i in message.Properties) compressMessage.Properties.Add(i);
                    }
                    else
                    {
                        //unable to get type
                        Trace.WriteLine(string.Format("Cannot try message compression because Type '{0}' is not available.", message.ContentType));
                        compressMessage = message;
                    }
                }
                else
                {
                    compressMessage = message;                    
                }
            }
            catch (Exception ex)
            {
                // Error with compression send original message
                Trace.WriteLine(string.Format("Error Compressing message body: {0}", ex.Message));
                compressMessage = message;                
            }
            return compressMessage;
        }

        private BrokeredMessage TryCompressMessage(string message, Dictionary<string, object> messagePropierties=null)
        {
            BrokeredMessage result = null;
            try
            {
                string messageId = Guid.NewGuid().ToString();

                if ((Encoding.ASCII.GetByteCount(message) > TopicManager.maxMessageSizeInBytes))
                {
                    Trace.WriteLine("Trying to compress message body.");
                    result = new BrokeredMessage((GZip.CompressContent(message)));
                    result.MessageId = messageId;
                    result.ContentType = "Json";
                    result.Properties.Add("Compression", "GZip");
                }
                else
                {
                    result = new BrokeredMessage(message);
                    result.MessageId = messageId;
                    result.ContentType = "Json";
                    result.Properties.Add("Format", "Json");
                }

                if (messagePropierties != null)
                {
                    foreach (KeyValuePair<string, object> i in messagePropierties) result.Properties.Add(i);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("Error Compressing message body: {0}", ex.Message));
            }
            return result;
        }

        /// <summary>
        /// Function to Uncompress a message body.
        /// </summary>
        /// <param name="message">Sent message.</param>
        /// <returns>BrokeredMessage with Decompressed Message body.</returns>
        private BrokeredMessage TryUncompressMessage(BrokeredMessage message)
        {
            BrokeredMessage uncompressMessage = null;
            try
            {
                if(message.Properties.ContainsKey("Compression"))
                {
                    if (!string.IsNullOrEmpty(message.ContentType))
                    {
                        Type typeMsg = Type.GetType(message.ContentType);
                        if (typeMsg != null)
                        {
                            byte[] bodyMessage = message.GetBody<byte[]>();
                            string decompressed = GZip.UncompressContent(bodyMessage);
                            dynamic bodyObject = JsonConvert.DeserializeObject(decompressed, typeMsg);
                            uncompressMessage = new BrokeredMessage(bodyObject);
                            uncompressMessage.MessageId = message.MessageId;
                            uncompressMessage.ContentType = message.ContentType;
                            foreach (KeyValuePair<string, object> i in message.Properties)
                                if (i.Key != "Compression") uncompressMessage.Properties.Add(i);
                        }
                        else if (message.ContentType == "Json")
                        {
                            uncompressMessage = new BrokeredMessage(GZip.UncompressContent(message.GetBody<byte[]>()));
                            uncompressMessage.MessageId = message.MessageId;
                            uncompressMessage.ContentType = message.ContentType;
                            foreach (KeyValuePair<string, object> i in message.Properties)
                                if (i.Key != "Compression") uncompressMessage.Properties.Add(i);
                        }
                        else
                        {
                            //unable to get type
                            Trace.WriteLine(string.Format("Cannot uncompress the message because Type '{0}' is not available.", message.ContentType));
                            uncompressMessage = null;
                        }
                    }
                    else
                    {
                        uncompressMessage = null;
                    }
                }
                else
                {
                    uncompressMessage = message;
                }
            }
            catch (Exception ex)
            {
                uncompressMessage = null;
                Trace.WriteLine(string.Format("Error Uncompressing message body: {0}", ex.Message));
            }
            return uncompressMessage;
        }
    }
}
