/*
 * Builds and runs WCF REST hosts from the application's configuration and keeps them in one shared
 * list. The parameterless Start scans the executable's config for web-service sections meant for
 * REST and passes their names to the array overload. That overload loads each section and has
 * AddServiceHost create one host per service element. It then opens every host still in the
 * Created state. Stop closes all of them.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.ServiceModel;
using System.ServiceModel.Configuration;
using System.ServiceModel.Description;
using BuilderLib.Services.Configuration;
using BuilderLib.Core.Extensions;
using System.ServiceModel.Web;
using BuilderLib.Services.Security;

namespace BuilderLib.Services.Rest
{
    public class ResourceHostFactory
    {
        #region Fields (2) 

        /// <summary>
        /// Shared by Start, Stop and AddServiceHost; hosts stay in it after being closed.
        /// </summary>
        private List<WebServiceHost> _hosts;
        private static ResourceHostFactory _instance;

        #endregion Fields 

        #region Constructors (2) 

        public List<WebServiceHost> HostItems
        {
            get { return _hosts; }
            set { _hosts = value; }
        }
        
        public static ResourceHostFactory Instance
        {
            // Created on first access and reused by every later caller.
            get { return _instance ?? (_instance = new ResourceHostFactory()); }
        }

        private ResourceHostFactory() {
            _hosts = new List<WebServiceHost>();
        }

        public void Start(ISessions sessions)
        {
            System.Configuration.Configuration config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            var service_configs = new List<string>();
            foreach (ConfigurationSection item in config.Sections)
            {
                // The exact type must match, so subclasses of WebServicesConfiguration are
                // skipped; an empty ServiceType counts as REST.
                if (item.GetType() == typeof(WebServicesConfiguration))
                    if (string.IsNullOrEmpty(((WebServicesConfiguration)item).ServiceType) ||
                        ((WebServicesConfiguration)item).ServiceType == "REST")
                    service_configs.Add(item.SectionInformation.Name);
            }

            // Only section names are passed on; the overload reloads each section by its name.
            Start(service_configs.ToArray(), sessions);
        }

        public void Start(string[] configs,ISessions sessions)
        {
            foreach (string item in configs)
            {
                WebServicesConfiguration config = WebServicesConfiguration.GetConfiguration(item);
                string rootUri = config.RootUri;
                string defaultNamespace = config.DefaultNamespace;
                bool useSSL = config.UseSSL.ToBool();
                ServiceCollection services = config.Services;

                // Each service element becomes its own host with its own endpoint.
                foreach (ServiceElement element in services)
                    AddServiceHost(element, rootUri, defaultNamespace, sessions, useSSL);
            }
            foreach (WebServiceHost item in _hosts)
            {
                // Only unopened hosts are opened, so hosts from an earlier Start are not reopened;
                // closed hosts are never Created, so a later Start leaves them closed.
                if (item.State == CommunicationState.Created) item.Open();
            }
        }

        public void Stop()
        {
            foreach (WebServiceHost item in _hosts)
            {
                item.Close();
            }
        }

        #endregion Constructors 

        #region Methods (1) 

        // Private Methods (1) 

        private void AddServiceHost(ServiceElement element, string rootUri, string defaultNamespace, ISessions sessions, bool useSSL)
        {
            Type serviceInterfaceType = Type.GetType(element.InterfaceType);
            Type serviceImplementationType = Type.GetType(element.ImplementationType);
            if (useSSL) rootUri = rootUri.Replace("http://", "https://");
            string fullBaseUri = rootUri + element.BaseUri;
            WebHttpBinding binding = ResourceHostFactoryShared.GetWebHttpBinding(defaultNamespace, useSSL);

            // No base addresses are given, so the endpoint below must use the absolute
            // fullBaseUri.
            var host = new WebServiceHost(serviceImplementationType, new Uri[0]);
            ResourceHostFactoryShared.ConfigureHost(host, element, sessions, useSSL);
            // Specify a restful endpoint.
            host.AddServiceEndpoint(serviceInterfaceType, binding, fullBaseUri);
            // Enable the help page and automatic format selection
            host.Description.Endpoints[0].Behaviors.Add(new WebHttpBehavior { HelpEnabled = true, AutomaticFormatSelectionEnabled = true });
            // Added unopened; the array overload of Start opens it after all sections are
            // processed.
            HostItems.Add(host);
        }

        #endregion Methods 
    }
}
