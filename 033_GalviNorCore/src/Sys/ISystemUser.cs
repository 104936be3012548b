namespace GalviNor.Core.Sys
{
    /// <summary>
    /// The account a service runs under.
    /// </summary>
    public interface ISystemUser
    {
        string Id { get; }

        string UserName { get; }

        string Password { get; }
    }
}
