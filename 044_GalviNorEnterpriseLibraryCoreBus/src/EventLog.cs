/*
 * Log entry with a type, a message and a detail, stamped with its creation time when constructed.
 */
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities
{
    using System;

    public class EventLog : BusinessObject
    {
        /// <summary>
        /// Message and detail are stored as given, including null or empty values.
        /// </summary>
        public EventLog(EventLogType type, string message, string detail, bool report)
        {
            // Wraps the local clock time, so the stored offset is the machine's current UTC
            // offset; CreationUtcDate is left unset.
            this.CreationDate = new DateTimeOffset(DateTime.Now);
            this.Type = type;
            this.Message = message;
            this.Detail = detail;
        }

        private EventLogType _type;
        public EventLogType Type
        {
            get { return _type; }
            set { _type = value; }
        }

        private string _message;
        public string Message
        {
            get { return _message; }
            set { _message = value; }
        }

        private string _detail;
        public string Detail
        {
            get { return _detail; }
            set { _detail = value; }
        }

        public event EventHandler<EventLogEventArgs> EventLogged;
    }
}
