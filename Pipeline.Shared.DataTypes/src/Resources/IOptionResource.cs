/*
 * Declares a WCF REST contract for managing options: custom options, structural options, their
 * assignment to houses, to communities and to houses within a community, and option source types.
 * Reads use HTTP GET, and so do most writes, which carry every field as a URI path segment and
 * report a bool. Custom options and source-type assignments are different: they travel as
 * serialized entities in POST or DELETE bodies. UriTemplate path variables bind only to string
 * parameters, so ids, costs, multipliers and flags arrive as text, and the implementing service
 * must parse them. Many operations come in pairs, keyed either by an id or by a number or code, so
 * callers can use whichever key they hold.
 */
#region Using
using Pipeline.Shared.DataTypes.Entities;
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
#endregion
namespace Pipeline.Shared.DataTypes.Resources
{
    /// <summary>
    /// Each [OperationContract] method becomes one endpoint, with its UriTemplate as the path under
    /// the service base address; template variables bind to parameters by name.
    /// </summary>
    [ServiceContract]
    public interface IOptionResource
    {
        #region custom option
        /// <summary>
        /// Takes no arguments and returns the whole list in one response. No ResponseFormat is set,
        /// so the endpoint's default format applies.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetAllCustomOptions")]
        List<CustomOption> GetAllCustomOptions();

        /// <summary>
        /// The {id} segment arrives as text, and the implementation must convert it before lookup.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetCustomOption/{id}")]
        CustomOption GetCustomOption(String id);

        /// <summary>
        /// The custom option is deserialized from the POST body rather than from path segments, so
        /// its fields need no percent-encoding and may contain slashes.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddCustomOption")]
        CustomOption AddCustomOption(CustomOption customOption);


        /// <summary>
        /// Uses the same body shape as AddCustomOption. The entity that comes back is the service's
        /// reply, not the argument object.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "UpdateCustomOption")]
        CustomOption UpdateCustomOption(CustomOption customOption);

        #endregion

        #region options

        /// <summary>
        /// Returns StructuralOption entities, a separate type from the CustomOption entities above.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetAllOptions")]
        List<StructuralOption> GetAllOptions();

        [OperationContract]
        [WebGet(UriTemplate = "GetOption/{optionId}")]
        StructuralOption GetOption(String optionId);

        /// <summary>
        /// All nine fields are required path segments, and a request missing one matches no
        /// template. A value containing a slash, question mark or other reserved character must be
        /// percent-encoded to stay in its own segment.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddOption/{options_Number}/{options_Name}/{options_Description}/{options_SalesDescription}/{options_Elevation}/{options_Multiplier}/{options_Cost}/{options_Size}/{OptionTypeId}")]
        Int32 AddOption(String options_Number, String options_Name, String options_Description, String options_SalesDescription, String options_Elevation, String options_Multiplier, String options_Cost, string options_Size, string OptionTypeId);

        /// <summary>
        /// These deletes are GET requests, so the HTTP method alone does not mark them as changes.
        /// The bool is the only outcome the contract reports.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "DeleteOptionById/{option_Id}")]
        bool DeleteOptionById(string option_Id);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteOptionByNumber/{option_Number}")]
        bool DeleteOptionByNumber(string option_Number);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteOptionByName/{option_Name}")]
        bool DeleteOptionByName(string option_Name);

        /// <summary>
        /// Takes option_IsGlobal, which AddOption lacks, so the global flag can be set through this
        /// update but not through the add. Like every other segment, it is sent as text.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "UpdateOptionById/{option_Id}/{option_Number}/{option_Name}/{option_Description}/{option_SalesDescription}/{option_Elevation}/{option_Multiplier}/{option_Cost}/{option_IsGlobal}/{options_Size}/{OptionTypeId}")]
        bool UpdateOptionById(String option_Id,String  option_Number, String option_Name, String option_Description, String option_SalesDescription, String option_Elevation, String option_Multiplier, String option_Cost, String option_IsGlobal, string options_Size, string OptionTypeId);

        /// <summary>
        /// Uses the same fields as UpdateOptionById without the id, with option_Number serving as
        /// the key. Because only one number is passed, this operation cannot change an option's
        /// number.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "UpdateOptionByNumber/{option_Number}/{option_Name}/{option_Description}/{option_SalesDescription}/{option_Elevation}/{option_Multiplier}/{option_Cost}/{option_IsGlobal}/{options_Size}/{OptionTypeId}")]
        bool UpdateOptionByNumber(String option_Number, String option_Name, String option_Description, String option_SalesDescription, String option_Elevation, String option_Multiplier, String option_Cost, String option_IsGlobal, string options_Size, string OptionTypeId);

        #endregion

        #region option to house
        [OperationContract]
        [WebGet(UriTemplate = "GetOptionHouseAssignmentByOptionId/{optionId}")]
        List<OptionToHouse> GetOptionHouseAssignmentByOptionId(String optionId);

        /// <summary>
        /// Is the by-number twin of the lookup above, returning the same OptionToHouse shape.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetOptionHouseAssignmentByOptionNumber/{optionNumber}")]
        List<OptionToHouse> GetOptionHouseAssignmentByOptionNumber(String optionNumber);

        /// <summary>
        /// Adds a userName segment beside the option key and returns OptionToHouseToCommunity rows
        /// rather than the plain house assignments of the two operations above.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetOptionHouseCommunityAssignmentByOptionId/{optionId}/{userName}")]
        List<OptionToHouseToCommunity> GetOptionHouseCommunityAssignmentByOptionId(String optionId, String userName);

        [OperationContract]
        [WebGet(UriTemplate = "GetOptionHouseCommunityAssignmentByOptionNumber/{optionNumber}/{userName}")]
        List<OptionToHouseToCommunity> GetOptionHouseCommunityAssignmentByOptionNumber(String optionNumber, String userName);


        [OperationContract]
        [WebGet(UriTemplate = "DeleteOptionHouseAssignmentByOptionId/{optionId}")]
        bool DeleteOptionHouseAssignmentByOptionId(String optionId);

        /// <summary>
        /// Is keyed by option number instead of id; otherwise it mirrors the by-id delete.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "DeleteOptionHouseAssignmentByOptionNumber/{optionNumber}")]
        bool DeleteOptionHouseAssignmentByOptionNumber(String optionNumber);

        /// <summary>
        /// Needs userName as well as the option key, matching the community-aware getters.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "DeleteOptionHouseCommunityAssignmentByOptionId/{optionId}/{userName}")]
        bool DeleteOptionHouseCommunityAssignmentByOptionId(String optionId, String userName);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteOptionHouseCommunityAssignmentByOptionNumber/{optionNumber}/{userName}")]
        bool DeleteOptionHouseCommunityAssignmentByOptionNumber(String optionNumber, String userName);

        /// <summary>
        /// Keys on option number and community code. Cost and the IsStandard and AlwaysAvailable
        /// flags arrive as text, and the implementation must parse them.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddUpdateOptionToCommunityByNumber/{optionNumber}/{communityCode}/{optionsToCommunities_Cost}/{optionsToCommunities_IsStandard}/{optionsToCommunities_AlwaysAvailable}")]
        bool AddUpdateOptionToCommunityByNumber(String optionNumber, String communityCode, String optionsToCommunities_Cost, String optionsToCommunities_IsStandard, String optionsToCommunities_AlwaysAvailable);

        /// <summary>
        /// Takes the same values as the by-number form but keys on option and community ids.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddUpdateOptionToCommunityById/{optionId}/{communityId}/{optionsToCommunities_Cost}/{optionsToCommunities_IsStandard}/{optionsToCommunities_AlwaysAvailable}")]
        bool AddUpdateOptionToCommunityById(String optionId, String communityId, String optionsToCommunities_Cost, String optionsToCommunities_IsStandard, String optionsToCommunities_AlwaysAvailable);

        /// <summary>
        /// Removes the option/community link identified by option number and community code.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "DeleteOptionToCommunityByNumber/{optionNumber}/{communityCode}")]
        bool DeleteOptionToCommunityByNumber(String optionNumber, String communityCode);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteOptionToCommunityById/{optionId}/{communityId}")]
        bool DeleteOptionToCommunityById(String optionId, String communityId);

        #endregion

        #region option to house in community
        /// <summary>
        /// Keys on three segments: option number, plan number and community code. All three must be
        /// present, and cost and IsStandard arrive as text.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddUpdateOptionToHouseInCommunityByNumber/{optionNumber}/{planNo}/{communityCode}/{optionsToHousesInCommunities_Cost}/{optionsToHousesInCommunities_IsStandard}")]
        bool AddUpdateOptionToHouseInCommunityByNumber(String optionNumber, String planNo, String communityCode, String optionsToHousesInCommunities_Cost, String optionsToHousesInCommunities_IsStandard);

        [OperationContract]
        [WebGet(UriTemplate = "AddUpdateOptionToHouseInCommunityById/{optionId}/{houseId}/{communityId}/{optionsToHousesInCommunities_Cost}/{optionsToHousesInCommunities_IsStandard}")]
        bool AddUpdateOptionToHouseInCommunityById(String optionId, String houseId, String communityId, String optionsToHousesInCommunities_Cost, String optionsToHousesInCommunities_IsStandard);

        /// <summary>
        /// Needs all three keys to identify the link, so it removes only that
        /// option/house/community combination.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "DeleteOptionToHouseInCommunityByNumber/{optionNumber}/{planNo}/{communityCode}")]
        bool DeleteOptionToHouseInCommunityByNumber(String optionNumber, String planNo, String communityCode);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteOptionToHouseInCommunityById/{optionId}/{houseId}/{communityId}")]
        bool DeleteOptionToHouseInCommunityById(String optionId, String houseId, String communityId);

        #endregion

        #region option source
        /// <summary>
        /// Takes no arguments and lists every source type. The ids it returns feed
        /// GetAllOptionsWithOptionSourceTypeId.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetAllOptionsSourceType")]
        List<OptionSourceType> GetAllOptionsSourceType();

        /// <summary>
        /// optionSourceTypeId is text, and the result is a list of assignments, not of options.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetAllOptionsWithOptionSourceTypeId/{optionSourceTypeId}")]
        List<OptionSourceTypeAssignment> GetAllOptionsWithOptionSourceTypeId(String optionSourceTypeId);

        /// <summary>
        /// Uses HTTP DELETE with the assignment in the request body rather than the path. The
        /// literal OptionSourceType segment is part of the route, so callers must include it.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "RemoveOptionSourceTypeToOption/OptionSourceType")]
        Boolean RemoveOptionSourceTypeToOption(OptionSourceTypeAssignment optionSourceType);

        /// <summary>
        /// Uses POST with the assignment in the body, under the same literal OptionSourceType route
        /// segment as the remove and assign operations.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "UpdateOptionSourceTypeToOption/OptionSourceType")]
        bool UpdateOptionSourceTypeToOption(OptionSourceTypeAssignment optionSourceType);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AssignOptionSourceTypeToOption/OptionSourceType")]
        bool AssignOptionSourceTypeToOption(OptionSourceTypeAssignment OptionSourceType);
        #endregion
    }
}
