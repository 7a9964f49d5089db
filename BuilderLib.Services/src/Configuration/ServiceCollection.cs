/*
 * Lets the config system read a services list, building one ServiceElement per entry and keying
 * each entry by its baseUri.
 */
using System.Configuration;

namespace BuilderLib.Services.Configuration
{
    /// <summary>The services of a <see cref="WebServicesConfiguration"/>, one per baseUri.</summary>
    public class ServiceCollection : ConfigurationElementCollection
    {
        protected override ConfigurationElement CreateNewElement()
        {
            return new ServiceElement();
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            // The cast holds because CreateNewElement makes only ServiceElement instances.
            return ((ServiceElement)element).BaseUri;
        }
    }
}
