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
        /// SortOrder is declared as int while taken from a path segment, so conversion happens
        /// before the method runs.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "OptionRoomCreated/{Name}/{SortOrder}")]
        bool OptionRoomCreated(string Name,int SortOrder);

        /// <summary>
        /// The id is text, but SortOrder is int.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "OptionRoomUpdated/{OptionRoomsId}/{Name}/{SortOrder}")]
        bool OptionRoomUpdated(string OptionRoomsId, string Name, int SortOrder);

        /// <summary>
        /// GET with a side effect: it removes the room.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "OptionRoomDeleted/{OptionRoomsId}")]
        bool OptionRoomDeleted(string OptionRoomsId);

    }
}
