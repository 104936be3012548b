/*
 * Declares an empty class whose constructor does nothing and which holds no state.
 */
namespace JalriNo.Infra.ServiceBus
{
    public class NotificationManager
    {
        public NotificationManager()
        {

        }
    }
}
