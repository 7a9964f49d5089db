/*
 * Exposes building group maintenance as a WCF contract in which add, update, delete and list are
 * all HTTP GET requests. Name, code and description travel as URL path segments, so
 * AddBuildingGroup/Framing/FR/Walls binds three strings. Each operation except the list returns a
 * bool.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Resources
{
    [ServiceContract]
    public interface IBuildingGroupResource
    {
        #region BuildingGroup Methods
        [OperationContract]
        [WebGet(UriTemplate = "AddBuildingGroup/{Name}/{Code}/{Description}")]
        bool AddBuildingGroup(string Name, string Code, string Description);

        [OperationContract]
        [WebGet(UriTemplate = "UpdateBuildingGroup/{BuildingGroupsId}/{Name}/{Code}/{Description}")]
        bool UpdateBuildingGroup(string BuildingGroupsId, string Name, string Code, string Description);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteBuildingGroup/{BuildingGroupsId}")]
        bool DeleteBuildingGroup(string BuildingGroupsId);

        [OperationContract]
        [WebGet(UriTemplate = "GetBuildingGroups")]
        List<BuildingGroup> GetBuildingGroups();
		#endregion
    }
}
