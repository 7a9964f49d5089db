/*
 * WCF contract for house events, all tagged EventType.House. It covers house creation, update and
 * deletion, and the creation and deletion of option-to-house links. Each is posted to a route
 * named after the event.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface IHouseEvent
    {
        [OperationContract]
        [Event(EventType = EventType.House, EventName = "HouseCreated")]
        [WebInvoke(UriTemplate = "HouseCreated", Method = "POST")]
        void HouseCreated(House data);

        [OperationContract]
        [Event(EventType = EventType.House, EventName = "HouseUpdated")]
        [WebInvoke(UriTemplate = "HouseUpdated", Method = "POST")]
        void HouseUpdated(House data);

        [OperationContract]
        [Event(EventType = EventType.House, EventName = "HouseDeleted")]
        [WebInvoke(UriTemplate = "HouseDeleted", Method = "POST")]
        void HouseDeleted(House data);

        /// <summary>
        /// The OptionToHouse links are reported under EventType.House, not Option, and have only
        /// created and deleted events, with no update.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.House, EventName = "OptionToHouseCreated")]
        [WebInvoke(UriTemplate = "OptionToHouseCreated", Method = "POST")]
        void OptionToHouseCreated(OptionToHouse data);

        [OperationContract]
        [Event(EventType = EventType.House, EventName = "OptionToHouseDeleted")]
        [WebInvoke(UriTemplate = "OptionToHouseDeleted", Method = "POST")]
        void OptionToHouseDeleted(OptionToHouse data);
    }
}
