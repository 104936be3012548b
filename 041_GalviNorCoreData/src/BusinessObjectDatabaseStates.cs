/*
 * Database states a business object can be in, numbered 0 to 2.
 */
namespace GalviNor.Core.Data
{
    public enum BusinessObjectDatabaseStates
    {
        New = 0,
        Modified = 1,
        Deleted = 2
    }
}
