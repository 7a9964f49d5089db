/*
 * Declares GET operations to list, create, fetch and delete notebooks, with the user given either
 * by name or by id. Creation puts every field into path segments, including notes, the option-id
 * list and, in the JSON variant, a serialized asset document. Free text must therefore be
 * URL-encoded so that each value stays within one segment. Create and delete return an int.
 */
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;
using System.Collections.Generic;

namespace Pipeline.Shared.DataTypes.Resources
{
    /// <summary>
    /// RESTFul service contract for notebooks
    /// </summary>
    [ServiceContract]
    public interface INotebookResource
    {
        /// <summary>
        /// The template variable is {username} while the parameter is Username. WCF matches
        /// template variables to parameters case-insensitively, so the value still binds.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetNotebooks/{username}")]
        List<Notebook> GetNotebooks(string Username);

        [OperationContract]
        [WebGet(UriTemplate = "GetNotebooksByUserId/{UserId}")]
        List<Notebook> GetNotebooksByUserId(string UserId);

        [OperationContract]
        [WebGet(UriTemplate = "CreateNotebook/{Username}/{NotebookName}/{Notes}/{HouseId}/{NotebookHouse_Mirrored}/{CommunityId}/{LotId}/{StrOptionsIds}")]
        int CreateNotebook(string Username, string NotebookName, string Notes, string HouseId, string NotebookHouse_Mirrored, string CommunityId, string LotId, string StrOptionsIds);

        [OperationContract]
        [WebGet(UriTemplate = "CreateNotebookByUserId/{UserId}/{NotebookName}/{Notes}/{HouseId}/{NotebookHouse_Mirrored}/{CommunityId}/{LotId}/{StrOptionsIds}")]
        int CreateNotebookByUserId(string UserId, string NotebookName, string Notes, string HouseId, string NotebookHouse_Mirrored, string CommunityId, string LotId, string StrOptionsIds);

        /// <summary>
        /// Extends CreateNotebookByUserId with AssetsJSON, CanvasScale and CanvasLeft after
        /// StrOptionsIds, giving eleven string segments in all.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "CreateNotebookByUserIdJSON/{UserId}/{NotebookName}/{Notes}/{HouseId}/{NotebookHouse_Mirrored}/{CommunityId}/{LotId}/{StrOptionsIds}/{AssetsJSON}/{CanvasScale}/{CanvasLeft}")]
        int CreateNotebookByUserIdJSON(string UserId, string NotebookName, string Notes, string HouseId, string NotebookHouse_Mirrored, string CommunityId, string LotId, string StrOptionsIds, string AssetsJSON, string CanvasScale, string CanvasLeft);

		[OperationContract]
		[WebGet(UriTemplate = "DeleteNotebook/{NotebookId}")]
		int DeleteNotebook(string NotebookId);

        [OperationContract]
        [WebGet(UriTemplate = "GetNotebook/{NotebookId}")]
        Notebook GetNotebook(string NotebookId);
    }
}
