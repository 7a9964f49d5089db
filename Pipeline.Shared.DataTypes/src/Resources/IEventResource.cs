using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;
using Pipeline.Shared.DataTypes.Events;
using System.ServiceModel.Activation;

namespace Pipeline.Shared.DataTypes.Resources
{
    /// <summary>
    /// RESTFul service contract for event invokations
    /// </summary>
    [ServiceContract]
    public interface IEventResource
    {

        /// <summary>
        /// Retrieves list of events
        /// </summary>
        /// <returns>List of EventAttribute</returns>
        [OperationContract]
        [WebGet(UriTemplate = "")]
        List<EventAttribute> GetEvents();


        /// <summary>
        /// Invokes an event in the event system. Event name and arguments are included in the <paramref name="eventData"/>
        /// </summary>
        /// <param name="eventData">Event name and arguments</param>
        [OperationContract(IsOneWay = true)]
        [WebInvoke(Method = "POST", UriTemplate = "")]
        void InvokeEvent(EventData eventData);



        /// <summary>
        /// Retrieves an example event for user reference
        /// </summary>
        /// <returns>EventData filled with example values</returns>
        [OperationContract]
        [WebGet(UriTemplate = "eventExample")]
        EventData EventExample();
    }
}
