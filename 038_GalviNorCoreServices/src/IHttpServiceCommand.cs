namespace GalviNor.Core.Services
{
    /// <summary>
    /// The service command served as an ASP.NET handler (HttpServiceCommandHandler).
    /// </summary>
    public interface IHttpServiceCommand : IServiceCommand
    {
    }
}
