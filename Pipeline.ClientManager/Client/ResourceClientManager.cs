using System.Net;
using Newtonsoft.Json;
using Pipeline.Shared.DataTypes.Entities;
using RestSharp;

namespace Pipeline.ClientManager.Client
{
    /// <summary>
    /// Client of the Pipeline server's REST resources: holds the server's root address and the
    /// signature that the resources take after a logon.
    /// </summary>
    public class ResourceClientManager
    {
        /// <summary>
        /// Route of the security resource (ISecurityResource) under the root address.
        /// </summary>
        public const string SecurityPath = "/security";

        public string RootUri { get; set; }
        public string Signature { get; set; }

        /// <summary>
        /// Logs on through ISecurityResource.Logon: POST {RootUri}/security/logon with the wrapped
        /// body {"username":..,"password":..}. A refused logon comes back with ValidUser false and
        /// no signature; a failed request throws.
        /// </summary>
        public LogonResult Logon(string email, string password)
        {
            var client = new RestClient(RootUri.TrimEnd('/') + SecurityPath + "/logon");
            var request = new RestRequest(Method.POST);
            request.AddHeader("Accept", "application/json");
            request.AddParameter("application/json", JsonConvert.SerializeObject(new { username = email, password }), ParameterType.RequestBody);

            IRestResponse response = client.Execute(request);
            if (response.ErrorException != null)
                throw response.ErrorException;
            if (response.StatusCode != HttpStatusCode.OK)
                throw new WebException("Logon failed: " + (int)response.StatusCode + " " + response.StatusDescription);

            return JsonConvert.DeserializeObject<LogonResult>(response.Content);
        }
    }
}
