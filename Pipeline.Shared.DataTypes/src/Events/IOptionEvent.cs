/*
 * WCF contract for option events in two families. StructuralOption creation, update and deletion
 * are tagged EventType.Option, while selection creation, update and deletion use
 * EventType.OptionSelections. Every operation posts its payload to a route named after the event.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface IOptionEvent
    {
        /// <summary>
        /// These three carry a StructuralOption and share the Option category with the other option
        /// events.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.Option, EventName = "OptionCreated")]
        [WebInvoke(UriTemplate = "OptionCreated", Method = "POST")]
        void OptionCreated(StructuralOption data);

        [OperationContract]
        [Event(EventType = EventType.Option, EventName = "OptionUpdated")]
        [WebInvoke(UriTemplate = "OptionUpdated", Method = "POST")]
        void OptionUpdated(StructuralOption data);

        [OperationContract]
        [Event(EventType = EventType.Option, EventName = "OptionDeleted")]
        [WebInvoke(UriTemplate = "OptionDeleted", Method = "POST")]
        void OptionDeleted(StructuralOption data);

        /// <summary>
        /// The selection events use a separate category and carry OptionSelectionFull, so they can
        /// be routed apart from changes to the options themselves.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.OptionSelections, EventName = "OptionSelectionCreated")]
        [WebInvoke(UriTemplate = "OptionSelectionCreated", Method = "POST")]
        void OptionSelectionCreated(OptionSelectionFull data);

        [OperationContract]
        [Event(EventType = EventType.OptionSelections, EventName = "OptionSelectionUpdated")]
        [WebInvoke(UriTemplate = "OptionSelectionUpdated", Method = "POST")]
        void OptionSelectionUpdated(OptionSelectionFull data);

        [OperationContract]
        [Event(EventType = EventType.OptionSelections, EventName = "OptionSelectionDeleted")]
        [WebInvoke(UriTemplate = "OptionSelectionDeleted", Method = "POST")]
        void OptionSelectionDeleted(OptionSelectionFull data);
    }
}
