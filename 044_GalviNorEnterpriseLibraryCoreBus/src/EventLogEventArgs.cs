/*
 * Carries the reported EventLog to subscribers of a recipient's EventLogged event.
 */
using System;

namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities {
	public class EventLogEventArgs : EventArgs {
		public EventLog EventLog { get; set; }
	}
}
