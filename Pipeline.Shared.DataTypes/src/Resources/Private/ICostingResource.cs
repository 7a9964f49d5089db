/*
 * Offers GET lookups of a house option's total cost, keyed either by community code, house and
 * option numbers or by ids, each with a dependent condition segment.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Resources.Private
{
    [ServiceContract]
    public interface ICostingResource
    {
        [OperationContract, WebGet(UriTemplate = "GetHouseOptionTotalCostByNumber/{CommunityCode}/{HouseNumber}/{OptionNumber}/{DependentCondition}")]
        HouseOptionTotalCost GetHouseOptionTotalCostByNumber(String CommunityCode, string HouseNumber, string OptionNumber, string DependentCondition);

        /// <summary>
        /// Only the route tells ids from numbers; all four segments must be present to match.
        /// </summary>
        [OperationContract, WebGet(UriTemplate = "GetHouseOptionTotalCostById/{CommunityId}/{HouseId}/{OptionId}/{DependentCondition}")]
        HouseOptionTotalCost GetHouseOptionTotalCostById(String CommunityId, string HouseId, string OptionId, string DependentCondition);
    }
}
