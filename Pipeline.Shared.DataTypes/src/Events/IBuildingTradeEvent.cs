/*
 * WCF contract for BuildingTrade notifications: created, deleted and updated. Each is posted to a
 * route named after the event, with the BuildingTrade as the body.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface IBuildingTradeEvent
    {
        /// <summary>
        /// The return type is void, so none of these operations defines a result body for the
        /// caller; any outcome has to travel some other way.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.BuildingTrade, EventName = "BuildingTradeCreated")]
        [WebInvoke(UriTemplate = "BuildingTradeCreated", Method = "POST")]
        void BuildingTradeCreated(BuildingTrade entity);

        [OperationContract]
        [Event(EventType = EventType.BuildingTrade, EventName = "BuildingTradeDeleted")]
        [WebInvoke(UriTemplate = "BuildingTradeDeleted", Method = "POST")]
        void BuildingTradeDeleted(BuildingTrade entity);

        [OperationContract]
        [Event(EventType = EventType.BuildingTrade, EventName = "BuildingTradeUpdated")]
        [WebInvoke(UriTemplate = "BuildingTradeUpdated", Method = "POST")]
        void BuildingTradeUpdated(BuildingTrade entity);
    }
}
