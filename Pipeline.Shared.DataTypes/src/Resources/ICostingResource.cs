/*
 * Exposes house and option cost totals as a WCF REST contract, looked up either by community code,
 * house number and option number or by ids. The single lookups are GETs with all three keys in the
 * path. The plural lookups POST an XML array of option ids or numbers in the bare body and return
 * a list of HouseOptionTotalCostMapped.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Resources
{
    [ServiceContract]
    public interface ICostingResource
    {
        #region Communities, House and optionids
        /// <summary>
        /// Returns total cost of a house with all default options. 
        /// 123, 35678, 7, 10, 1
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetHouseOptionTotalCostByNumber/{CommunityCode}/{HouseNumber}/{OptionNumber}")]
        HouseOptionTotalCostMapped GetHouseOptionTotalCostByNumber(string CommunityCode, string HouseNumber, string OptionNumber);

        [OperationContract]
        [WebGet(UriTemplate = "GetHouseOptionTotalCostById/{CommunityId}/{HouseId}/{OptionId}")]
        HouseOptionTotalCostMapped GetHouseOptionTotalCostById(string CommunityId, string HouseId, string OptionId);

        /// <summary>
        /// The path keys are CommunityCode and HouseNumber, as in the ByNumber variant, and
        /// OptionsIds in the template is literal text. The null default applies only to callers of
        /// this interface, not to HTTP requests.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "GetHouseOptionsTotalCostById/{CommunityCode}/{HouseNumber}/OptionsIds", BodyStyle = WebMessageBodyStyle.Bare, RequestFormat = WebMessageFormat.Xml, ResponseFormat = WebMessageFormat.Xml)]
        List<HouseOptionTotalCostMapped> GetHouseOptionsTotalCostById(string CommunityCode, string HouseNumber, string[] OptionsIds = null);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "GetHouseOptionsTotalCostByNumber/{CommunityCode}/{HouseNumber}/OptionsNumbers", BodyStyle = WebMessageBodyStyle.Bare, RequestFormat = WebMessageFormat.Xml, ResponseFormat = WebMessageFormat.Xml)]
        List<HouseOptionTotalCostMapped> GetHouseOptionsTotalCostByNumber(string CommunityCode, string HouseNumber, string[] OptionsNumbers = null);

        #endregion
    }
}
