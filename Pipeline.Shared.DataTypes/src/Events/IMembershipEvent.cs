/*
 * WCF contract for the single member-creation event, which posts a UserAccount to the
 * MemberCreated route.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface IMembershipEvent
    {
        [OperationContract]
        [Event(EventType = EventType.Member, EventName = "memberCreated")]
        [WebInvoke(UriTemplate = "MemberCreated", Method = "POST")]
        void MemberCreated(UserAccount member);
    }
}
