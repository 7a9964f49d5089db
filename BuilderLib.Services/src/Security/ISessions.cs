namespace BuilderLib.Services.Security
{
    /// <summary>
    /// The server program's logon sessions. The program hands its store to the host factories, which
    /// give it to every service they host (see <see cref="ResourceHostFactoryShared.GetSessions"/>).
    /// </summary>
    public interface ISessions
    {
    }
}
