/*
 * Exposes building trade maintenance as a WCF contract in which add, update, delete and list are
 * all HTTP GET requests. The id, name, code and description are URL path segments, so
 * DeleteBuildingTrade/8 binds BuildingTradesId "8". Each operation except the list returns a bool.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Resources
{
    [ServiceContract]
    public interface IBuildingTradeResource
    {
        #region BuildingTrade Methods

        [OperationContract]
        [WebGet(UriTemplate = "AddBuildingTrade/{Name}/{Code}/{Description}")]
        bool AddBuildingTrade(string Name, string Code, string Description);

        [OperationContract]
        [WebGet(UriTemplate = "UpdateBuildingTrade/{BuildingTradesId}/{Name}/{Code}/{Description}")]
        bool UpdateBuildingTrade(string BuildingTradesId, string Name, string Code, string Description);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteBuildingTrade/{BuildingTradesId}")]
        bool DeleteBuildingTrade(string BuildingTradesId);

        [OperationContract]
        [WebGet(UriTemplate = "GetBuildingTrades")]
        List<BuildingTrade> GetBuildingTrades();
		#endregion
    }
}
