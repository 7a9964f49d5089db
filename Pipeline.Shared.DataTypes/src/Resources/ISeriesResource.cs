/*
 * Exposes series create, update and delete as GET routes that carry every field as a path segment
 * and return a bool.
 */
using System.ServiceModel;
using System.ServiceModel.Web;

using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Resources
{
    [ServiceContract]
    public interface ISeriesResource
    {
        /*  Series API */

        [OperationContract, WebGet(UriTemplate = "SeriesCreated/{Title}/{Code}/{Description}")]
        bool SeriesCreated(string Title, string Code, string Description);

        /// <summary>
        /// The values sit in URL segments, so reserved characters such as a slash must be
        /// percent-encoded for the route to match.
        /// </summary>
        [OperationContract, WebGet(UriTemplate = "SeriesUpdated/{SeriesId}/{Title}/{Code}/{Description}")]
        bool SeriesUpdated(string SeriesId, string Title, string Code, string Description);

        [OperationContract, WebGet(UriTemplate = "SeriesDeleted/{SeriesId}")]
        bool SeriesDeleted(string SeriesId);
    }
}
