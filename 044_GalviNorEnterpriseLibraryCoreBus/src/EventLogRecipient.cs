/*
 * Stores each reported log in memory, then raises EventLogged for subscribers;
 * EventLogManager.Report reaches it by name.
 */
using System.Collections.Generic;

namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities {
	public class EventLogRecipient : BusinessObject {
		List<EventLog> eventLogs = new List<EventLog>();
		public List<EventLog> EventLogs {
			get {
				return eventLogs;
			}
		}

		public event System.EventHandler<EventLogEventArgs> EventLogged;

		public void Report(EventLog eventLog) {
			EventLogs.Add(eventLog);
			// The local copy keeps the null check and the call on the same delegate; the log is
			// already stored before any handler runs.
			System.EventHandler<EventLogEventArgs> handler = EventLogged;
			if (handler != null) {
				EventLogEventArgs ea = new EventLogEventArgs();
				ea.EventLog = eventLog;
				// The sender passed is the log itself, not this recipient.
				handler(eventLog, ea);
			}
		}
	}
}
