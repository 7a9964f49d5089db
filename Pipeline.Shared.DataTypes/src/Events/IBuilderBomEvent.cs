/*
 * Contract for a single House-typed event, HouseQuantitiesUploaded. It is posted to a route of the
 * same name, and its payload is typed only as object.
 */
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface IBuilderBomEvent
    {
        [OperationContract]
        [Event(EventType = EventType.House, EventName = "HouseQuantitiesUploaded")]
        [WebInvoke(UriTemplate = "HouseQuantitiesUploaded", Method = "POST")]
        void HouseQuantitiesUploaded(object sender);
    }
}
