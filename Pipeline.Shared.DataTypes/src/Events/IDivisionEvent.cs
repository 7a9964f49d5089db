/*
 * WCF contract for Division notifications: created, deleted and updated. Each is a POST whose
 * route repeats the event name and whose body is a Division.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface IDivisionEvent
    {
        /// <summary>
        /// All three operations share EventType.Division and differ only by event name and route,
        /// which stay identical to the method names.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.Division, EventName = "DivisionCreated")]
        [WebInvoke(UriTemplate = "DivisionCreated", Method = "POST")]
        void DivisionCreated(Division entity);

        [OperationContract]
        [Event(EventType = EventType.Division, EventName = "DivisionDeleted")]
        [WebInvoke(UriTemplate = "DivisionDeleted", Method = "POST")]
        void DivisionDeleted(Division entity);

        [OperationContract]
        [Event(EventType = EventType.Division, EventName = "DivisionUpdated")]
        [WebInvoke(UriTemplate = "DivisionUpdated", Method = "POST")]
        void DivisionUpdated(Division entity);
    }
}
