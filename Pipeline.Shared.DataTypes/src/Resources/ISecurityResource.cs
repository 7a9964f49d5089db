/*
 * Exposes POST logon and logoff; Logon uses WrappedRequest because both username and password come
 * from the body, and a bare request allows only one body parameter.
 */
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Resources
{
    [ServiceContract]
    public interface ISecurityResource
    {
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "logon", BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        LogonResult Logon(string username, string password);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "logoff")]
        void Logoff(string signature);
    }
}
