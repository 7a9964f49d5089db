/*
 * WCF contract for BuildingGroup notifications: created, deleted and updated. Each is a POST whose
 * route matches its event name and whose body is a BuildingGroup.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface IBuildingGroupEvent
    {
        /// <summary>
        /// The Event name and the UriTemplate are separate strings, so renaming one leaves the
        /// other unchanged; both must be edited together to keep them aligned.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.BuildingGroup, EventName = "BuildingGroupCreated")]
        [WebInvoke(UriTemplate = "BuildingGroupCreated", Method = "POST")]
        void BuildingGroupCreated(BuildingGroup entity);

        [OperationContract]
        [Event(EventType = EventType.BuildingGroup, EventName = "BuildingGroupDeleted")]
        [WebInvoke(UriTemplate = "BuildingGroupDeleted", Method = "POST")]
        void BuildingGroupDeleted(BuildingGroup entity);

        [OperationContract]
        [Event(EventType = EventType.BuildingGroup, EventName = "BuildingGroupUpdated")]
        [WebInvoke(UriTemplate = "BuildingGroupUpdated", Method = "POST")]
        void BuildingGroupUpdated(BuildingGroup entity);
    }
}
