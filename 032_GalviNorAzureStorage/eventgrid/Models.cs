// The GalviNor.Azure.EventGridV4 wrapper's models: the members 073 sets.
using System;

namespace GalviNor.Azure.EventGridV4.Models
{
    /// <summary>
    /// EventGridClient builds its publisher from these: ServiceURL becomes the topic Uri and SasKey
    /// the AzureKeyCredential.
    /// </summary>
    public class EventGridCredentials
    {
        public string SasKey { get; set; }
        public string ServiceURL { get; set; }
    }

    /// <summary>
    /// Each property is copied onto the SDK's EventGridEvent when the event is published.
    /// </summary>
    public class EventGridEvent
    {
        public string Id { get; set; }
        public string EventType { get; set; }
        public string DataVersion { get; set; }
        public string Subject { get; set; }
        public DateTime EventTime { get; set; }
        public object Data { get; set; }
    }
}
