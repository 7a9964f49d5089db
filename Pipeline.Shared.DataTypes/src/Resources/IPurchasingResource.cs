/*
 * Declares a WCF REST contract for purchasing setup: cost codes, cost types, cost categories,
 * release groups and cutoff phases each get add, update-by-key and delete-by-id operations, plus
 * link and unlink operations that tie building phases, options, option groups and jobs to those
 * records. WebInvoke and WebGet map each operation to an HTTP method and URI template. Most POST
 * and PUT calls carry an input object in the body, while every DELETE call takes its keys as path
 * segments. Record and link operations return int, the variance estimate call returns an object,
 * and the job-link calls return bool.
 */
using Pipeline.Data.DataTypes.PurchasingModule;
using Pipeline.Shared.DataTypes.Entities;
using Pipeline.Shared.DataTypes.Entities.PurchasingEntities;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Resources
{
    /// <summary>
    /// ServiceContract exposes each OperationContract member as a service operation, and a host
    /// using the web HTTP behavior routes requests by the templates below.
    /// </summary>
    [ServiceContract]
    public interface IPurchasingResource
    {
        /// <summary>
        /// Unlike the other Add operations, this returns a VarianceEstimate object rather than an
        /// int.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddVarianceEstimate")]
        VarianceEstimate AddVarianceEstimate(VarianceEstimate varianceEstimate);

        /// <summary>
        /// This removal is a POST with the link in the body, unlike the other Remove operations,
        /// which use DELETE with keys in the path.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "RemoveJobToCutoffPhase")]
        bool RemoveJobToCutoffPhase(JobToCutoffPhase jobsToCutOffPhases);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddJobToCutoffPhase")]
        bool AddJobToCutoffPhase(JobToCutoffPhase jobsToCutOffPhases);

        /// <summary>
        /// WebGet without a UriTemplate falls back to the operation name with parameters in the
        /// query string, so a call looks like GET GetAllCutoffPhasesToJob?JobsId=12. Bare returns
        /// the list without a wrapper element.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<JobToCutoffPhase> GetAllCutoffPhasesToJob(int JobsId);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddCostCode")]
        int AddCostCode(InsertUpdateDeleteCostCodesInput input);

        /// <summary>
        /// The by-Id and by-Name updates take the same input type, so the route, not the body type,
        /// decides which one runs.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "PUT", UriTemplate = "UpdateCostCodeById")]
        int UpdateCostCodeById(InsertUpdateDeleteCostCodesInput input);

        [OperationContract]
        [WebInvoke(Method = "PUT", UriTemplate = "UpdateCostCodeByName")]
        int UpdateCostCodeByName(InsertUpdateDeleteCostCodesInput input);

        /// <summary>
        /// WCF binds UriTemplate path variables only to string parameters, so ids arrive as text:
        /// DELETE DeleteCostCodeById/15 gives CostCodes_Id = "15".
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteCostCodeById/{CostCodes_Id}")]
        int DeleteCostCodeById(string CostCodes_Id);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddBuildingPhaseToCostCode")]
        int AddBuildingPhaseToCostCode(BuildingPhaseToCostCodeInput input);

        /// <summary>
        /// The link to remove is named by two path keys in template order:
        /// RemoveBuildingPhaseToCostCode/15/7 means cost code 15 and building phase 7.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "RemoveBuildingPhaseToCostCode/{CostCodes_Id}/{BuildingPhases_Id}")]
        int RemoveBuildingPhaseToCostCode(string CostCodes_Id, string BuildingPhases_Id);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddCostType")]
        int AddCostType(InsertUpdateDeleteCostTypeInput input);

        [OperationContract]
        [WebInvoke(Method = "PUT", UriTemplate = "UpdateCostTypeById")]
        int UpdateCostTypeById(InsertUpdateDeleteCostTypeInput input);

        [OperationContract]
        [WebInvoke(Method = "PUT", UriTemplate = "UpdateCostTypeByName")]
        int UpdateCostTypeByName(InsertUpdateDeleteCostTypeInput input);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteCostTypeById/{CostTypes_Id}")]
        int DeleteCostTypeById(string CostTypes_Id);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddCostCategoryToCostType")]
        int AddCostCategoryToCostType(CostCategoryToCostTypeInput input);

        /// <summary>
        /// Here the category id comes first and the type id second, the reverse of the word order
        /// in the operation name.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "RemoveCostCategoryToCostType/{CostCategories_Id}/{CostTypes_Id}")]
        int RemoveCostCategoryToCostType(string CostCategories_Id, string CostTypes_Id);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddCostCategory")]
        int AddCostCategory(InsertUpdateDeleteCostCategoryInput input);

        [OperationContract]
        [WebInvoke(Method = "PUT", UriTemplate = "UpdateCostCategoryById")]
        int UpdateCostCategoryById(InsertUpdateDeleteCostCategoryInput input);

        [OperationContract]
        [WebInvoke(Method = "PUT", UriTemplate = "UpdateCostCategoryByName")]
        int UpdateCostCategoryByName(InsertUpdateDeleteCostCategoryInput input);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteCostCategoryById/{CostCategories_Id}")]
        int DeleteCostCategoryById(string CostCategories_Id);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddBuildingPhaseToCostCategory")]
        int AddBuildingPhaseToCostCategory(CostCategoryToBuildingPhaseInput input);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "RemoveBuildingPhaseToCostCategory/{CostCategories_Id}/{BuildingPhases_Id}")]
        int RemoveBuildingPhaseToCostCategory(string CostCategories_Id, string BuildingPhases_Id);

        /// <summary>
        /// Release group routes use ReleaseGroupsId without an underscore, while
        /// AddBuildingPhaseToReleaseGroup below uses ReleaseGroups_Id.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteReleaseGroupById/{ReleaseGroupsId}")]
        int DeleteReleaseGroupById(string ReleaseGroupsId);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "RemoveBuildingPhaseToReleaseGroup/{ReleaseGroupsId}/{BuildingPhasesId}")]
        int RemoveBuildingPhaseToReleaseGroup(string ReleaseGroupsId, string BuildingPhasesId);

        /// <summary>
        /// Unlike the other Add link operations, this POST takes both keys from the path rather
        /// than from an input object, so the request carries no body parameter.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddBuildingPhaseToReleaseGroup/{ReleaseGroups_Id}/{BuildingPhases_Id}")]
        int AddBuildingPhaseToReleaseGroup(string ReleaseGroups_Id, string BuildingPhases_Id);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddReleaseGroup")]
        int AddReleaseGroup(InsertUpdateDeleteReleaseGroup releaseGroups);

        [OperationContract]
        [WebInvoke(Method = "PUT", UriTemplate = "UpdateReleaseGroupById")]
        int UpdateReleaseGroupById(InsertUpdateDeleteReleaseGroup releaseGroups);

        [OperationContract]
        [WebInvoke(Method = "PUT", UriTemplate = "UpdateReleaseGroupByName")]
        int UpdateReleaseGroupByName(InsertUpdateDeleteReleaseGroup releaseGroups);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddCutoffPhase")]
        int AddCutoffPhase(InsertUpdateDeleteCutOffPhaseInput input);

        [OperationContract]
        [WebInvoke(Method = "PUT", UriTemplate = "UpdateCutoffPhaseById")]
        int UpdateCutoffPhaseById(InsertUpdateDeleteCutOffPhaseInput input);

        /// <summary>
        /// Cutoff phases are updated by Code, where the other record types use Name as the second
        /// key.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "PUT", UriTemplate = "UpdateCutoffPhaseByCode")]
        int UpdateCutoffPhaseByCode(InsertUpdateDeleteCutOffPhaseInput input);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteCutoffPhaseById/{CutOffPhases_Id}")]
        int DeleteCutoffPhaseById(string CutOffPhases_Id);

        //Cut off phase to building phase
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddBuildingPhaseToCutoffPhase")]
        int AddBuildingPhaseToCutoffPhase(InsertUpdateDeleteCutoffPhaseToBuildingPhaseInput input);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "RemoveBuildingPhaseToCutoffPhase/{CutOffPhases_Id}/{BuildingPhases_Id}")]
        int RemoveBuildingPhaseToCutoffPhase(string CutOffPhases_Id, string BuildingPhases_Id);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddBuildingPhaseToOptionGroup")]
        int AddBuildingPhaseToOptionGroup(InsertUpdateDeleteOptionGroupsToCutOffPhasesInput input);

        /// <summary>
        /// The route's keys are a cutoff phase id and an option group id; no building phase id
        /// appears in it.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "RemoveBuildingPhaseToOptionGroup/{CutOffPhases_Id}/{OptionGroups_Id}")]
        int RemoveBuildingPhaseToOptionGroup(string CutOffPhases_Id, string OptionGroups_Id);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddBuildingPhaseToOption")]
        int AddBuildingPhaseToOption(InsertUpdateDeleteOptionsToCutOffPhasesInput input);

        /// <summary>
        /// As with option groups, the pair removed is a cutoff phase and an option, both given as
        /// path strings.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "RemoveBuildingPhaseToOption/{CutOffPhases_Id}/{Options_Id}")]
        int RemoveBuildingPhaseToOption(string CutOffPhases_Id, string Options_Id);
    }
}
