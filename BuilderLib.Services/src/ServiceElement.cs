using System.Configuration;

// In this namespace, not BuilderLib.Services.Configuration: files that import both that namespace and
// System.ServiceModel.Configuration would find two ServiceElement types.
namespace BuilderLib.Services
{
    /// <summary>One service: its contract, the class that implements it and its address below the root.</summary>
    public class ServiceElement : ConfigurationElement
    {
        /// <summary>Assembly-qualified name of the service contract.</summary>
        [ConfigurationProperty("interfaceType", IsRequired = true)]
        public string InterfaceType
        {
            get { return (string)this["interfaceType"]; }
        }

        /// <summary>Assembly-qualified name of the class that implements it.</summary>
        [ConfigurationProperty("implementationType", IsRequired = true)]
        public string ImplementationType
        {
            get { return (string)this["implementationType"]; }
        }

        /// <summary>Path appended to the section's rootUri, e.g. "General".</summary>
        [ConfigurationProperty("baseUri", IsRequired = true, IsKey = true)]
        public string BaseUri
        {
            get { return (string)this["baseUri"]; }
        }
    }
}
