/*
 * WCF contract for OptionRoom notifications: created, deleted and updated. Each is a POST whose
 * route repeats the event name and whose body is an OptionRoom.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface IOptionRoomEvent
    {
        /// <summary>
        /// All three share EventType.OptionRoom; only the event name and route tell them apart.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.OptionRoom, EventName = "OptionRoomCreated")]
        [WebInvoke(UriTemplate = "OptionRoomCreated", Method = "POST")]
        void OptionRoomCreated(OptionRoom entity);

        [OperationContract]
        [Event(EventType = EventType.OptionRoom, EventName = "OptionRoomDeleted")]
        [WebInvoke(UriTemplate = "OptionRoomDeleted", Method = "POST")]
        void OptionRoomDeleted(OptionRoom entity);

        [OperationContract]
        [Event(EventType = EventType.OptionRoom, EventName = "OptionRoomUpdated")]
        [WebInvoke(UriTemplate = "OptionRoomUpdated", Method = "POST")]
        void OptionRoomUpdated(OptionRoom entity);
    }
}
