/*
 * WCF contract for Community notifications: created, updated and deleted. Each is posted with the
 * Community as its body, to a route that matches the event name.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface ICommunityEvent
    {
        /// <summary>
        /// No message format is set here, so formats come from WebInvoke and the endpoint's
        /// defaults rather than from this contract.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.Community, EventName = "CommunityCreated")]
        [WebInvoke(UriTemplate = "CommunityCreated", Method = "POST")]
        void CommunityCreated(Community data);

        [OperationContract]
        [Event(EventType = EventType.Community, EventName = "CommunityUpdated")]
        [WebInvoke(UriTemplate = "CommunityUpdated", Method = "POST")]
        void CommunityUpdated(Community data);

        [OperationContract]
        [Event(EventType = EventType.Community, EventName = "CommunityDeleted")]
        [WebInvoke(UriTemplate = "CommunityDeleted", Method = "POST")]
        void CommunityDeleted(Community data);
    }
}
