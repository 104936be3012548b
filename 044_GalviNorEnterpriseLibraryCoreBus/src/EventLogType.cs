/*
 * Severity levels for a reported EventLog, passed through EventLogManager.Report.
 */
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities {
	public enum EventLogType {
		Error,
		Warning,
		Information,
	}
}
