// GalviNor.Azure.EventGridV4, the Event Grid wrapper 073 uses: publishes events to an Event Grid
// topic through the served Azure.Messaging.EventGrid client. Endpoint and key come from the caller
// (073 reads appSettings EventGridTopicEndpoint / EventGridTopicSASKey).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Azure;
using Azure.Messaging.EventGrid;
using GalviNor.Azure.EventGridV4.Models;

namespace GalviNor.Azure.EventGridV4
{
    public class EventGridClient
    {
        private readonly EventGridPublisherClient client;

        public EventGridClient(EventGridCredentials credentials)
        {
            client = new EventGridPublisherClient(new Uri(credentials.ServiceURL), new AzureKeyCredential(credentials.SasKey));
        }

        public Task PublishEvents(IList<Models.EventGridEvent> events)
        {
            return client.SendEventsAsync(events.Select(e => new global::Azure.Messaging.EventGrid.EventGridEvent(
                e.Subject, e.EventType, e.DataVersion, e.Data) { Id = e.Id, EventTime = e.EventTime }));
        }
    }
}
