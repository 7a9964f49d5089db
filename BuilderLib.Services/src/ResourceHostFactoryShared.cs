using System.ServiceModel;
using System.ServiceModel.Web;
using BuilderLib.Services.Security;

namespace BuilderLib.Services
{
    /// <summary>What every web service host of the server shares: its binding and its set-up.</summary>
    public static class ResourceHostFactoryShared
    {
        /// <summary>
        /// A plain HTTP binding, or HTTPS (transport security) when <paramref name="useSSL"/> is set.
        /// </summary>
        public static WebHttpBinding GetWebHttpBinding(string defaultNamespace, bool useSSL)
        {
            var binding = new WebHttpBinding(useSSL ? WebHttpSecurityMode.Transport : WebHttpSecurityMode.None);
            if (!string.IsNullOrEmpty(defaultNamespace))
                binding.Namespace = defaultNamespace;
            return binding;
        }

        /// <summary>
        /// Hands the host the server's sessions; the address and security come with the endpoint and
        /// its binding.
        /// </summary>
        public static void ConfigureHost(WebServiceHost host, ServiceElement element, ISessions sessions, bool useSSL)
        {
            host.Extensions.Add(new SessionsExtension(sessions));
        }

        /// <summary>The sessions of the host that runs the current call, for a service implementation.</summary>
        public static ISessions GetSessions()
        {
            return OperationContext.Current?.Host.Extensions.Find<SessionsExtension>()?.Sessions;
        }

        private class SessionsExtension : IExtension<ServiceHostBase>
        {
            public SessionsExtension(ISessions sessions)
            {
                Sessions = sessions;
            }

            public ISessions Sessions { get; }

            public void Attach(ServiceHostBase owner)
            {
            }

            public void Detach(ServiceHostBase owner)
            {
            }
        }
    }
}
