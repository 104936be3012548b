/*
 * Routes reports by name through one static dictionary shared by all callers. Recipients must be
 * added to Recipients first; Report then builds an EventLog and hands it to the named recipient.
 */
using System.Collections.Generic;

namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities {
	public abstract class EventLogManager {
		static Dictionary<string, EventLogRecipient> recipients = new Dictionary<string, EventLogRecipient>();
		public static Dictionary<string, EventLogRecipient> Recipients {
			get {
				return recipients;
			}
		}
		public static void Report(string recipient, EventLogType type, string message, string detail) {
			try {
				// An unknown name throws KeyNotFoundException here; the empty catch swallows it,
				// so nothing is logged and the caller sees no error.
				EventLogRecipient eventLogRecipient = recipients[recipient];

				EventLog eventLog = new EventLog(type, message, detail, true);
				eventLogRecipient.Report(eventLog);
			}
			catch { }
		}
	}
}
