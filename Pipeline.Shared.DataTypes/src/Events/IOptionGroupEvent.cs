/*
 * WCF contract for OptionGroup notifications: created, deleted and updated. Each is posted with
 * the OptionGroup as its body, to a route equal to the event name.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface IOptionGroupEvent
    {
        /// <summary>
        /// All three share EventType.OptionGroup; only the event name and route tell them apart.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.OptionGroup, EventName = "OptionGroupCreated")]
        [WebInvoke(UriTemplate = "OptionGroupCreated", Method = "POST")]
        void OptionGroupCreated(OptionGroup entity);

        [OperationContract]
        [Event(EventType = EventType.OptionGroup, EventName = "OptionGroupDeleted")]
        [WebInvoke(UriTemplate = "OptionGroupDeleted", Method = "POST")]
        void OptionGroupDeleted(OptionGroup entity);

        [OperationContract]
        [Event(EventType = EventType.OptionGroup, EventName = "OptionGroupUpdated")]
        [WebInvoke(UriTemplate = "OptionGroupUpdated", Method = "POST")]
        void OptionGroupUpdated(OptionGroup entity);
    }
}
