/*
 * Holds an error's message and extra details as two settable strings.
 */
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities
{
    public class BaseException
    {
        public string Message { get; set; }
        public string Details { get; set; }
    }
}
