#region Using and name spaces

using System;
using System.ServiceModel;
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel.Web;

#endregion

namespace Pipeline.Shared.DataTypes.Resources
{
    /// <summary>
    /// Room management exposed over WCF web HTTP GET routes.
    /// </summary>
    [ServiceContract]
    public interface IOptionRoomResource
    {
        /// <summary>
        /// SortOrder is taken from a path segment, so it is declared as string, like every path
        /// variable.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "OptionRoomCreated/{Name}/{SortOrder}")]
        bool OptionRoomCreated(string Name,string SortOrder);

        /// <summary>
        /// The id and SortOrder are text.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "OptionRoomUpdated/{OptionRoomsId}/{Name}/{SortOrder}")]
        bool OptionRoomUpdated(string OptionRoomsId, string Name, string SortOrder);

        /// <summary>
        /// GET with a side effect: it removes the room.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "OptionRoomDeleted/{OptionRoomsId}")]
        bool OptionRoomDeleted(string OptionRoomsId);

    }
}
