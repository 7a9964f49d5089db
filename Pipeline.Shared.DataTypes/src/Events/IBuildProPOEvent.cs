/*
 * WCF contract with one BuildPro endpoint. It takes a raw XML element as the POST body and answers
 * with an XmlElement-free InvokeResponse, serialized as XML.
 */
using Pipeline.Shared.DataTypes.Entities.BuildPro;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Xml;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface IBuildProPOEvent
    {
        [OperationContract]
        [Event(EventType = EventType.BuildPro, EventName = "Invoke")]
        [WebInvoke(UriTemplate = "Invoke", Method = "POST", ResponseFormat = WebMessageFormat.Xml, BodyStyle = WebMessageBodyStyle.Bare)]
        InvokeResponse Invoke(XmlElement xml);
    }
}
