/*
 * WCF contract for CustomOption notifications: created, deleted and updated. Each is posted to its
 * matching route with the CustomOption as the body.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface ICustomOptionEvent
    {
        /// <summary>
        /// The EventType is CustomOption, a category separate from Option, so subscribers to Option
        /// events are not matched by these.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.CustomOption, EventName = "CustomOptionCreated")]
        [WebInvoke(UriTemplate = "CustomOptionCreated", Method = "POST")]
        void CustomOptionCreated(CustomOption entity);

        [OperationContract]
        [Event(EventType = EventType.CustomOption, EventName = "CustomOptionDeleted")]
        [WebInvoke(UriTemplate = "CustomOptionDeleted", Method = "POST")]
        void CustomOptionDeleted(CustomOption entity);

        [OperationContract]
        [Event(EventType = EventType.CustomOption, EventName = "CustomOptionUpdated")]
        [WebInvoke(UriTemplate = "CustomOptionUpdated", Method = "POST")]
        void CustomOptionUpdated(CustomOption entity);
    }
}
