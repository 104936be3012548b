/*
 * Declares an internal class with only an empty constructor.
 */
using System.Web;
using System.ServiceModel.Activation;

namespace GalviNor.Core.Services
{
    class crossdomain
    {
        public crossdomain()
        {
            
        }
    }
}
