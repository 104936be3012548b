/*
 * Three log event severities; Error is the default value (zero).
 */
namespace GalviNor.Core.BusinessEntities {
    public enum EventLogType {
        Error,
        Warning,
        Information
    }

}
