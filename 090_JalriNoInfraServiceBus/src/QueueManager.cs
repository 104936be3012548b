/*
 * Wraps one Azure Service Bus queue: NamespaceManager calls create, check and delete it, and a
 * single lazily created QueueClient serves every send and receive method. Before sending, a
 * message whose ContentType names a resolvable type has its binary DataContract body read back
 * into that type and rewritten as JSON. The JSON is sent as a string tagged Format=Json or, above
 * the size limit, GZip-compressed and tagged Compression=GZip. Receiving reverses this and returns
 * a new message whose body is the rebuilt object. The asynchronous path can hold messages in
 * lockedMessages until CompleteMessage or AbandonMessage settles them on the same instance.
 */
using System;
using System.IO;
using System.Runtime.Serialization;
using System.Configuration;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using System.Xml;
using Microsoft.ServiceBus;
using Microsoft.ServiceBus.Messaging;
using JalriNo.Infra.Common;

namespace JalriNo.Infra.ServiceBus
{
    public class QueueManager
    {
        /// <summary>
        /// Created on first use by QueueMessage, ReceiveMessage, BeginReceiveMessage or
        /// EndReceiveMessage, and then reused by all of them until CloseQueue closes it.
        /// </summary>
        private QueueClient queueClient;
        string connectionString = string.Empty;
        const int maxMessageSizeInBytes = 256000; //256KB original max message size: 256000
        const short maxTrials = 4;
        /// <summary>
        /// Messages from EndReceiveMessage that are still unsettled, keyed by MessageId; a second
        /// message with an id already present is not added, and the earlier entry stays.
        /// </summary>
        Dictionary<string, BrokeredMessage> lockedMessages;
        const string serviceBusConnStringKey = "Microsoft.ServiceBus.ConnectionString";

        /// <summary>
        /// Throws when the AppSettings connection string is missing or whitespace; received
        /// messages are not completed on receive by default.
        /// </summary>
        public QueueManager(string queueName)
        {
            QueueName = queueName;
            MarkMessageAsCompletedOnReceive = false;
            lockedMessages = new Dictionary<string, BrokeredMessage>();

            if (string.IsNullOrWhiteSpace(ConfigurationManager.AppSettings[serviceBusConnStringKey]))
            {
                throw new Exception(string.Format("{0} not found in AppSettings section", serviceBusConnStringKey));
            }

            this.connectionString = ConfigurationManager.AppSettings[serviceBusConnStringKey].ToString();
        }

        /// <summary>
        /// Takes the connection string as given, without the AppSettings check.
        /// </summary>
        public QueueManager(string queueName, string connectionString)
        {
            QueueName = queueName;
            MarkMessageAsCompletedOnReceive = false;
            lockedMessages = new Dictionary<string, BrokeredMessage>();

            this.connectionString = connectionString;
        }

        public string QueueName { get; set; }
        public bool MarkMessageAsCompletedOnReceive { get; set; }

        /// <summary>
        /// The queue gets a 1024 MB cap, a one-hour time-to-live and a two-minute lock, which is
        /// how long a held message can wait for CompleteMessage; an existing queue causes a throw,
        /// not reuse.
        /// </summary>
        public void CreateQueue()
        {
            QueueDescription qd = new QueueDescription(QueueName);

            qd.MaxSizeInMegabytes = 1024;
            qd.DefaultMessageTimeToLive = new TimeSpan(1, 0, 0);
            qd.LockDuration = new TimeSpan(0, 2, 0);

            NamespaceManager nm = NamespaceManager.CreateFromConnectionString(connectionString);

            Trace.WriteLine(string.Format("Creating Queue '{0}'...", QueueName));

            if (nm.QueueExists(QueueName))
            {
                throw new Exception((string.Format("Queue '{0}' Already exists.", QueueName)));
            }

            nm.CreateQueue(qd);

            Trace.WriteLine(string.Format("Queue '{0}' Created.", QueueName));
        }

        public void CloseQueue()
        {
            if (queueClient != null && !queueClient.IsClosed) queueClient.Close();
        }

        public bool QueueExists()
        {
            NamespaceManager nm = NamespaceManager.CreateFromConnectionString(connectionString);

            return nm.QueueExists(QueueName);
        }

        /// <summary>
        /// Throws when the queue does not exist, so calling it twice fails the second time.
        /// </summary>
        public void RemoveQueue()
        {
            NamespaceManager nm = NamespaceManager.CreateFromConnectionString(connectionString);

            Trace.WriteLine(string.Format("Removing Queue '{0}'...", QueueName));

            if (!nm.QueueExists(QueueName))
            {
                throw new Exception((string.Format("Queue '{0}' does not exists.", QueueName)));
            }

            nm.DeleteQueue(QueueName);

            Trace.WriteLine(string.Format("Queue '{0}' Removed.", QueueName));
        }

        /// <summary>
        /// A size-exceeded error is rethrown unchanged; any other error becomes a plain Exception
        /// carrying only the original message text.
        /// </summary>
        public void QueueMessage(BrokeredMessage message)
        {
            if (queueClient == null) queueClient = QueueClient.CreateFromConnectionString(connectionString, QueueName);

            Trace.WriteLine("Sending message to Queue...");

            try
            {
                message = TryCompressMessage(message);
                // Properties.Add throws if the message already has EnqueuedTimeUtc, and that ends
                // in the generic catch.
                message.Properties.Add("EnqueuedTimeUtc", DateTime.UtcNow);
                queueClient.Send(message);
            }
            catch (MessageSizeExceededException mse)
            {
                Trace.WriteLine(string.Format("Error: {0}.", mse.Message));
                throw;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("Error queuing Message: {0}", ex.Message));
                throw new Exception(string.Format("Error queuing Message: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Waits up to 10 seconds and returns null on timeout, or after a transient
        /// MessagingException and a 2-second pause. A decodable message is completed at once,
        /// whatever MarkMessageAsCompletedOnReceive says, and its rebuilt copy is returned. An
        /// undecodable one is abandoned so it can be delivered again, and then an exception is
        /// thrown.
        /// </summary>
        public BrokeredMessage ReceiveMessage()
        {
            if (queueClient == null) queueClient = QueueClient.CreateFromConnectionString(connectionString, QueueName);

            Console.WriteLine("Receiving message from Queue...");

            BrokeredMessage receivedMessaage = null;

            try
            {
                receivedMessaage = queueClient.Receive(TimeSpan.FromSeconds(10));

                if (receivedMessaage != null)
                {
                    Trace.WriteLine(string.Format("Message received: Id = {0}", receivedMessaage.MessageId));

                    BrokeredMessage uncompressedMessage = TryUncompressMessage(receivedMessaage);

                    if (uncompressedMessage != null)
                    {
                        receivedMessaage.Complete();
                        // Drops any lockedMessages entry with the same MessageId, because that id
                        // is now settled.
                        if (lockedMessages.ContainsKey(receivedMessaage.MessageId)) lockedMessages.Remove(receivedMessaage.MessageId);
                        receivedMessaage = uncompressedMessage;
                    }
                    else
                    {
                        var messageId = receivedMessaage.MessageId;
                        receivedMessaage.Abandon();
                        throw new Exception(string.Format("There is a problem With Message '{0}'", messageId));
                    }
                }
            }
            catch (MessagingException mex)
            {
                if (!mex.IsTransient)
                {
                    Console.WriteLine(mex.Message);
                    throw;
                }
                else
                {
                    HandleTransientErrors(mex);
                }
            }

            return receivedMessaage;
        }

        /// <summary>
        /// The callback should pass its IAsyncResult to EndReceiveMessage; the client itself is
        /// passed as the async state.
        /// </summary>
        public IAsyncResult BeginReceiveMessage(AsyncCallback callback)
        {
            if (queueClient == null) queueClient = QueueClient.CreateFromConnectionString(connectionString, QueueName);

            Console.WriteLine("Listening & Receiving message from Queue...");

            return queueClient.BeginReceive(callback, queueClient);
        }

        /// <summary>
        /// Returns the rebuilt message, or null when nothing arrived or decoding failed; in that
        /// case the original is abandoned and logged rather than thrown. With
        /// MarkMessageAsCompletedOnReceive false, the original stays locked in lockedMessages until
        /// CompleteMessage or AbandonMessage is called with its MessageId.
        /// </summary>
        public BrokeredMessage EndReceiveMessage(IAsyncResult asyncResult)
        {
            if (queueClient == null) queueClient = QueueClient.CreateFromConnectionString(connectionString, QueueName);

            BrokeredMessage receivedMessaage = queueClient.EndReceive(asyncResult);

            BrokeredMessage uncompressedMessage = null;

            if(receivedMessaage != null)
            {
                Trace.WriteLine(string.Format("Message received: Id = {0}", receivedMessaage.MessageId));
                
                uncompressedMessage = TryUncompressMessage(receivedMessaage);

                if (uncompressedMessage != null)
                {
                    if (MarkMessageAsCompletedOnReceive)
                    {
                        receivedMessaage.Complete();
                    }
                    else
                    {
                        if (!lockedMessages.ContainsKey(receivedMessaage.MessageId)) lockedMessages.Add(receivedMessaage.MessageId, receivedMessaage);
                    }
                }
                else
                {
                    var messageId = receivedMessaage.MessageId;
                    receivedMessaage.Abandon();
                    Trace.WriteLine(string.Format("There is a problem With Message '{0}'", messageId));
                }
            }

            return uncompressedMessage;
        }

        /// <summary>
        /// Returns false for any id not held, for example one completed on receive or already
        /// settled. A MessageLockLostException after the lock period propagates, and the entry is
        /// left in the dictionary.
        /// </summary>
        public bool CompleteMessage(string messageId)
        {
            if (lockedMessages.ContainsKey(messageId))
            {
                try
                {
                    lockedMessages[messageId].Complete();
                    // The entry is removed only after Complete succeeds.
                    lockedMessages.Remove(messageId);
                }
                catch (MessageLockLostException mlle)
                {
                    // The message lock has expired.
                    throw;
                }
                catch (Exception)
                {
                    throw;
                }
                return true;
            }
            
            return false;
        }

        /// <summary>
        /// Abandoning releases the lock so the message can be delivered again; returns false when
        /// the id is not held.
        /// </summary>
        public bool AbandonMessage(string messageId)
        {
            if (lockedMessages.ContainsKey(messageId))
            {
                lockedMessages[messageId].Abandon();
                lockedMessages.Remove(messageId);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Only logs and blocks the calling thread for 2 seconds; no retry is made, so
        /// ReceiveMessage then returns what it holds.
        /// </summary>
        private void HandleTransientErrors(MessagingException e)
        {
            Trace.WriteLine(e.Message);
            Thread.Sleep(2000);
        }

        /// <summary>
        /// Needs ContentType to be a type name that Type.GetType can resolve and a body that is a
        /// binary-XML DataContract stream of that type. An empty or unknown type, or any exception,
        /// returns the original message unchanged, so sending still goes ahead.
        /// </summary>
        private BrokeredMessage TryCompressMessage(BrokeredMessage message)
        {
            BrokeredMessage compressedMessage = null;

            try
            {
                if (!string.IsNullOrEmpty(message.ContentType))
                {
                    Type incomingType = Type.GetType(message.ContentType);

                    if (incomingType != null)
                    {
                        System.IO.Stream stream = message.GetBody<System.IO.Stream>();
                        DataContractSerializer dcs = new DataContractSerializer(incomingType);
                        XmlDictionaryReader reader = XmlDictionaryReader.CreateBinaryReader(stream, XmlDictionaryReaderQuotas.Max);
                        Object messageBusinessObject = dcs.ReadObject(reader);
                        // Compression is chosen when either the original message size or the ASCII
                        // byte count of this JSON exceeds 256000. A 300,000-byte JSON is gzipped,
                        // while 90,000 bytes of JSON from a 100,000-byte message go out as a plain
                        // JSON string.
                        string jsonMessage = Newtonsoft.Json.JsonConvert.SerializeObject(messageBusinessObject);

                        #region COMPRESSING IF NEEDED

                        //Compress if needed
                        if(message.Size > maxMessageSizeInBytes || System.Text.Encoding.ASCII.GetByteCount(jsonMessage) > maxMessageSizeInBytes)
                        {
                            Trace.WriteLine("Trying to compress message body.");

                            // MessageId and ContentType are carried over so the receiver can
                            // resolve the type again, and the Compression property is the marker
                            // TryUncompressMessage looks for.
                            compressedMessage = new BrokeredMessage(GZip.CompressContent(jsonMessage));
                            compressedMessage.MessageId = message.MessageId;
                            compressedMessage.ContentType = message.ContentType;
                            compressedMessage.Properties.Add("Compression", "GZip");
                        }
                        else
                        {
                            compressedMessage = new BrokeredMessage(jsonMessage);
                            compressedMessage.MessageId = message.MessageId;
                            compressedMessage.ContentType = message.ContentType;
                            // The original's properties are copied next; if it already has a
                            // Compression or Format property, Add throws and the catch sends the
                            // original instead.
                            compressedMessage.Properties.Add("Format", "Json");
                         }
                        #endregion

                        //wrap custom and default properties
                        foreach (var p in message.Properties) compressedMessage.Properties.Add(p);

                    }
                    else
                    {
                        Trace.WriteLine(string.Format("Cannot try message compression because Type '{0}' is not available.", message.ContentType));
                        compressedMessage = message;
                    }
                }
                else
                {
                    compressedMessage = message;
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("Error Compressing message body: {0}", ex.Message));
                // Covers failures such as a body that is not a DataContract stream of the named
                // type.
                compressedMessage = message;
            }

            return compressedMessage;
        }

        /// <summary>
        /// Returns a new message whose body is the JSON deserialized into the ContentType type, or
        /// the original when there is nothing to decode. Returns null when decoding is impossible:
        /// a compressed message with an unresolvable type, or any exception. Both receive paths
        /// treat null as a bad message and abandon it.
        /// </summary>
        private BrokeredMessage TryUncompressMessage(BrokeredMessage message)
        {
            BrokeredMessage uncompressedMessage = null;
            Type targetType = null;

            try
            {
                if (!string.IsNullOrEmpty(message.ContentType))
                {
                    targetType = Type.GetType(message.ContentType);

                    if (targetType != null)
                    {
                        string jsonMessage = string.Empty;

                        //de-compress if necessary
                        if (message.Properties.ContainsKey("Compression"))
                        {
                            // A compressed body is read as a byte array and unzipped back to the
                            // JSON text.
                            var c = message.GetBody<byte[]>();
                            jsonMessage = GZip.UncompressContent(c);
                        }
                        else
                        {
                            if (message.Properties.ContainsKey("Format") && message.Properties["Format"].ToString() == "Json")
                                jsonMessage = message.GetBody<string>();
                        }

                        if (!string.IsNullOrEmpty(jsonMessage))
                        {
                            dynamic dynamicObject = Newtonsoft.Json.JsonConvert.DeserializeObject(jsonMessage, targetType);
                            // The object becomes the body of a new message, so readers call
                            // GetBody with the target type. Every property except Compression is
                            // copied, Format=Json included.
                            uncompressedMessage = new BrokeredMessage(dynamicObject);
                            uncompressedMessage.MessageId = message.MessageId;
                            uncompressedMessage.ContentType = message.ContentType;
                            foreach (var p in message.Properties) if (p.Key != "Compression") uncompressedMessage.Properties.Add(p);
                        }
                        else
                        {
                            // A known type with neither marker is passed through unchanged.
                            uncompressedMessage = message;
                        }
                    }
                }

                // This also runs when ContentType is empty, so a compressed message with no type
                // or an unknown type gives null.
                if (message.Properties.ContainsKey("Compression") && targetType == null)
                {
                    Trace.WriteLine(string.Format("Cannot uncompress the message because Type '{0}' is not available.", message.ContentType));
                    uncompressedMessage = null;
                }
                else
                {
                    // Covers messages without a ContentType, and uncompressed ones with an unknown
                    // type, which pass through unchanged.
                    if (uncompressedMessage == null) uncompressedMessage = message;
                }
            }
            catch (Exception ex)
            {
                uncompressedMessage = null;
                Trace.WriteLine(string.Format("Error Uncompressing message body: {0}", ex.Message));
            }

            return uncompressedMessage;
        }
    }
}
