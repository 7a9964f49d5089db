/*
 * Declares GET operations that create, update and delete option groups, each returning a bool.
 * Create and update carry Name, ParentId and SortOrder as string path segments. Update and delete
 * address the group by OptionGroupsId.
 */
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Resources
{
    /// <summary>
    /// RESTFul service contract for option groups
    /// </summary>
    [ServiceContract]
    public interface IOptionGroupResource
    {
        #region Group Manipulation

        [OperationContract]
        [WebGet(UriTemplate = "OptionGroupCreated/{Name}/{ParentId}/{SortOrder}")]
        bool OptionGroupCreated(string Name, string ParentId, string SortOrder);

        [OperationContract]
        [WebGet(UriTemplate = "OptionGroupUpdated/{OptionGroupsId}/{Name}/{ParentId}/{SortOrder}")]
        bool OptionGroupUpdated(string OptionGroupsId, string Name, string ParentId, string SortOrder);

        [OperationContract]
        [WebGet(UriTemplate = "OptionGroupDeleted/{OptionGroupsId}")]
        bool OptionGroupDeleted(string OptionGroupsId);

        #endregion
    }
}
