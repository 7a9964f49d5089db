/*
 * WCF contract for Job notifications, all tagged EventType.Job, each posting a whole Job to a
 * route named after the event. Besides creation, deletion and a general update, it declares four
 * narrower update events.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface IJobEvent
    {
        /// <summary>
        /// The drafting status, status, configuration and config-options events each carry the full
        /// Job; the event name alone tells which aspect changed.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.Job, EventName = "JobSentToDraftingStatusUpdated")]
        [WebInvoke(UriTemplate = "JobSentToDraftingStatusUpdated", Method = "POST")]
        void JobSentToDraftingStatusUpdated(Job entity);

        [OperationContract]
        [Event(EventType = EventType.Job, EventName = "JobStatusUpdated")]
        [WebInvoke(UriTemplate = "JobStatusUpdated", Method = "POST")]
        void JobStatusUpdated(Job entity);

        [OperationContract]
        [Event(EventType = EventType.Job, EventName = "JobConfigurationUpdated")]
        [WebInvoke(UriTemplate = "JobConfigurationUpdated", Method = "POST")]
        void JobConfigurationUpdated(Job entity);

        [OperationContract]
        [Event(EventType = EventType.Job, EventName = "JobConfigOptionsUpdated")]
        [WebInvoke(UriTemplate = "JobConfigOptionsUpdated", Method = "POST")]
        void JobConfigOptionsUpdated(Job entity);

        [OperationContract]
        [Event(EventType = EventType.Job, EventName = "JobCreated")]
        [WebInvoke(UriTemplate = "JobCreated", Method = "POST")]
        void JobCreated(Job entity);

        /// <summary>
        /// JobUpdated is separate from the four specific update events above, so a change raised
        /// under one name does not match subscribers of another.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.Job, EventName = "JobUpdated")]
        [WebInvoke(UriTemplate = "JobUpdated", Method = "POST")]
        void JobUpdated(Job entity);

        [OperationContract]
        [Event(EventType = EventType.Job, EventName = "JobDeleted")]
        [WebInvoke(UriTemplate = "JobDeleted", Method = "POST")]
        void JobDeleted(Job entity);
    }
}
