using System.Configuration;

namespace BuilderLib.Services.Configuration
{
    /// <summary>
    /// One group of web services in the program's config file: where they listen and which
    /// contracts they serve, e.g.
    /// <code>
    /// &lt;section name="pipelineServices" type="BuilderLib.Services.Configuration.WebServicesConfiguration, BuilderLib.Services" /&gt;
    /// &lt;pipelineServices serviceType="REST" rootUri="http://127.0.0.1:8080/" defaultNamespace="http://pipeline/" useSSL="false"&gt;
    ///   &lt;services&gt;
    ///     &lt;add baseUri="General" interfaceType="..." implementationType="..." /&gt;
    ///   &lt;/services&gt;
    /// &lt;/pipelineServices&gt;
    /// </code>
    /// </summary>
    public class WebServicesConfiguration : ConfigurationSection
    {
        /// <summary>Reads the section of that name from the program's config file.</summary>
        public static WebServicesConfiguration GetConfiguration(string sectionName)
        {
            return (WebServicesConfiguration)ConfigurationManager.GetSection(sectionName);
        }

        /// <summary>"REST" or empty for REST hosts.</summary>
        [ConfigurationProperty("serviceType", DefaultValue = "")]
        public string ServiceType
        {
            get { return (string)this["serviceType"]; }
        }

        /// <summary>Address that each service's baseUri is appended to.</summary>
        [ConfigurationProperty("rootUri", IsRequired = true)]
        public string RootUri
        {
            get { return (string)this["rootUri"]; }
        }

        [ConfigurationProperty("defaultNamespace", DefaultValue = "")]
        public string DefaultNamespace
        {
            get { return (string)this["defaultNamespace"]; }
        }

        /// <summary>Text read as a flag ("true", "yes", "1", "t").</summary>
        [ConfigurationProperty("useSSL", DefaultValue = "false")]
        public string UseSSL
        {
            get { return (string)this["useSSL"]; }
        }

        [ConfigurationProperty("services", IsDefaultCollection = false)]
        [ConfigurationCollection(typeof(ServiceCollection))]
        public ServiceCollection Services
        {
            get { return (ServiceCollection)this["services"]; }
        }
    }
}
