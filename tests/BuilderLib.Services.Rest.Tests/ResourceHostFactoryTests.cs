/*
 * Starts the REST hosts in a second AppDomain and calls one of them over HTTP. The test copies its
 * own App.config to a temporary file, rewriting every loopback address to a free port, and gives
 * that file to the new domain. Server is a MarshalByRefObject, so its calls run inside that
 * domain, and ResourceHostFactory.Instance there reads the copied config. GeneralResource's reply
 * includes the sessions object given to Start, so "1.0 server sessions" shows that the host got
 * it. The finally block unloads the domain and deletes the file even when an assert fails.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Text.RegularExpressions;
using BuilderLib.Services.Security;
using Xunit;

namespace BuilderLib.Services.Rest.Tests
{
    [ServiceContract]
    public interface IGeneralResource
    {
        [OperationContract, WebGet(UriTemplate = "GetVersion")]
        string GetVersion();
    }

    /// <summary>Answers with the version and the name of the sessions its host was given.</summary>
    public class GeneralResource : IGeneralResource
    {
        /// <summary>
        /// Casts the stored sessions back to NamedSessions; any other ISessions given to Start
        /// would make this cast throw.
        /// </summary>
        public string GetVersion() => "1.0 " + ((NamedSessions)ResourceHostFactoryShared.GetSessions()).Name;
    }

    [Serializable]
    public class NamedSessions : ISessions
    {
        public string Name { get; set; }
    }

    /// <summary>The server program's part: starts the hosts from its config file, and stops them.</summary>
    public class Server : MarshalByRefObject
    {
        public CommunicationState Start()
        {
            ResourceHostFactory.Instance.Start(new NamedSessions { Name = "server sessions" });
            // This assert runs inside the server domain, so a config with zero or several host
            // items fails the call from the test domain.
            Assert.Single(ResourceHostFactory.Instance.HostItems);
            return ResourceHostFactory.Instance.HostItems[0].State;
        }

        public void Stop() => ResourceHostFactory.Instance.Stop();
    }

    public class ResourceHostFactoryTests
    {
        [Fact]
        public void Start_HostsTheConfiguredServicesOnTheirAddresses()
        {
            // Port 0 lets the operating system pick a free port. The listener is stopped right
            // away, so the service host can bind that port.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            // The server reads its own config file: App.config's section, on that free port, in a domain of its own.
            string configFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".config");
            File.WriteAllText(configFile, Regex.Replace(File.ReadAllText(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile),
                @"127\.0\.0\.1:\d+/", $"127.0.0.1:{port}/"));
            var domain = AppDomain.CreateDomain("PipelineServer", null,
                new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = configFile });
            try
            {
                var server = (Server)domain.CreateInstanceAndUnwrap(typeof(Server).Assembly.FullName, typeof(Server).FullName);
                Assert.Equal(CommunicationState.Opened, server.Start());

                string reply = new WebClient().DownloadString($"http://127.0.0.1:{port}/General/GetVersion");

                Assert.Contains("1.0 server sessions", reply);
                // Reached only when the asserts pass; otherwise unloading the domain in finally
                // tears the hosts down.
                server.Stop();
            }
            finally
            {
                AppDomain.Unload(domain);
                File.Delete(configFile);
            }
        }
    }
}
