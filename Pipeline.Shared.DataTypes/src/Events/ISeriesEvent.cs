/*
 * Declares the WCF contract for Series notifications as three POST operations for create, delete
 * and update. Each takes a Series from the request body and is tagged with EventType.Series and an
 * EventName equal to its method name and its URI path.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface ISeriesEvent
    {
        [OperationContract]
        [Event(EventType = EventType.Series, EventName = "SeriesCreated")]
        [WebInvoke(Method = "POST", UriTemplate = "SeriesCreated")]
        void SeriesCreated(Series entity);

        [OperationContract]
        [Event(EventType = EventType.Series, EventName = "SeriesDeleted")]
        [WebInvoke(Method = "POST", UriTemplate = "SeriesDeleted")]
        void SeriesDeleted(Series entity);

        [OperationContract]
        [Event(EventType = EventType.Series, EventName = "SeriesUpdated")]
        [WebInvoke(Method = "POST", UriTemplate = "SeriesUpdated")]
        void SeriesUpdated(Series entity);
	}
}
