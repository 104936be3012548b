/*
 * Combines ServiceCommand with the web contract as the WCF service class. It allows ASP.NET
 * compatibility so that HttpContext.Current can be present for header reading and WriteResponse.
 * Its constructor loads configuration through the app setting.
 */
using System.ServiceModel;
using System.ServiceModel.Web;
using System.ServiceModel.Channels;
using System.ServiceModel.Activation;

using GalviNor.Core.Data;
using GalviNor.Core.Exceptions;
using GalviNor.Core.Text;
using GalviNor.Core.Runtime;

using GalviNor.Core.Services.Configuration;

namespace GalviNor.Core.Services
{
    [AspNetCompatibilityRequirements(RequirementsMode = AspNetCompatibilityRequirementsMode.Allowed)]
    public class WebServiceCommandHandler : ServiceCommand, IWebServiceCommand, IServiceCommand
    {
        public WebServiceCommandHandler() : base()
        {
            
        }
    }
}
