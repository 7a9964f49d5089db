/*
 * Declares the WCF REST contract for the sales side: scenarios, option selections, contracts, job
 * customers and lot status, sales contracts and their documents, email templates, custom fields,
 * job documents and pathway log entries. WebGet operations take every argument from the query
 * string under its parameter name, and their route defaults to the operation name. WebInvoke
 * operations use POST, PUT or DELETE and carry at most one argument, which travels as the request
 * body. The interface holds no state and needs no call order, but implementations and clients bind
 * to it, so renaming a method, parameter or UriTemplate changes the wire address.
 */
using Pipeline.Shared.DataTypes.Entities;
using Pipeline.Shared.DataTypes.Entities.SalesEntities;
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Resources {
    /// <summary>
    /// No Name or Namespace is given, so the contract takes the interface name and the default WCF
    /// contract namespace; both appear in generated client proxies.
    /// </summary>
    [ServiceContract]
    public interface ISalesResource {
        /// <summary>
        /// With no UriTemplate the route is the operation name, and Bare body style makes the list
        /// itself the response body with no wrapper element.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<OpenApprovedScenarios> GetAllOpenApprovedScenarios();

        /// <summary>
        /// UsersId is read from the query, as in ?UsersId=&lt;guid&gt;; a value that will not
        /// convert to a Guid fails in WCF before the implementation runs.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<OpenScenarios> GetAllScenariosForUser(Guid UsersId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        FullScenario GetFullScenario(int ScenarioId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<FullScenario> GetAllApprovedDeltaFullScenariosByJobId(int JobId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        Scenario GetScenario(int ScenarioId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Scenario> GetAllScenariosForCustomer(Guid CustomerId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Scenario> GetAllOpenScenariosForCustomer(Guid CustomerId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Scenario> GetAllApprovedScenariosByJobId(int JobId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Scenario> GetAllApprovedDeltaScenariosByJobId(int JobId);

        /// <summary>
        /// WebInvoke defaults to Bare body style, so the posted Scenario is the whole request body,
        /// and the returned Scenario is the whole response.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "CreateScenario")]
        Scenario CreateScenario(Scenario ScenarioToCreate);

        /// <summary>
        /// Declared as a GET, so both values come from the query string, e.g.
        /// ?JobId=12&amp;ApprovingUserId=&lt;guid&gt;, even though the result is a FullScenario
        /// built for that job.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        FullScenario CreateAndApproveScenarioByJobId(int JobId, Guid ApprovingUserId);

        /// <summary>
        /// NameOfCopy comes from the query string, so callers must URL-encode spaces and reserved
        /// characters; the int result is what the implementation returns for the copy.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        int CopyScenario(int Scenarios_Id, string NameOfCopy);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "SaveScenario")]
        Scenario SaveScenario(Scenario ScenarioToSave);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "ApproveScenario")]
        Scenario ApproveScenario(Scenario ScenarioToApprove);

        /// <summary>
        /// The template has no variable, so Customer_Id is read from the POST body instead of the
        /// URL.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "DeleteAllScenariosByCustomerId")]
        bool DeleteAllScenariosByCustomerId(Guid Customer_Id);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        Scenario ApproveScenarioByScenarioId(int ScenarioId, Guid UserId);

        /// <summary>
        /// The template "DeleteScenario" has no {ScenarioId} slot, so the id travels in the DELETE
        /// request body.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteScenario")]
        bool DeleteScenario(int ScenarioId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        int GetScenarioReversed(int ScenariosId);

        /// <summary>
        /// Declared as a GET, so price arrives as query text converted to decimal, e.g.
        /// ?scenarioId=7&amp;price=315000.50.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        bool UpdateHousePriceModified(int scenarioId, decimal price);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Selection> GetSelectionsForOption(int Options_Id);


        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        Selection GetSelection(int Selections_Id);


        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<SelectionGroup> GetSelectionGroupsForOption(int OptionId);


        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<AvailableSalesOption> GetAvailableCommunityHouseOptionsWithoutSelections(int CommunityId, int HouseId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<AvailableSalesOption> GetAvailableCommunityHouseOptionsWithoutSelectionsByGroup(int CommunityId, int HouseId, int OptionGroups_Id);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<AvailableSalesOption> GetAvailableCommunityHouseOptions(int CommunityId, int HouseId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<OptionGroup> GetOptionGroups(int CommunityId, int HouseId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<AvailableSalesOption> GetAvailableCommunityHouseOption(int CommunityId, int HouseId, int OptionId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Contract> GetAllContracts();

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Contract> GetAllContractsToCommunity(int CommunityId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<ConfigContract> GetAllJobConfigContracts(int JobId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<ConfigContract> GetAllScenarioConfigContracts(int ScenarioId);

        /// <summary>
        /// With no UriTemplate the DELETE route is the operation name and JobId is sent as the
        /// body.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE")]
        bool DeleteAllContractsFromJob(int JobId);

        [OperationContract]
        [WebInvoke(Method = "DELETE")]
        bool DeleteConfigContract(int ConfigContracts_Id);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "CreateConfigContract")]
        string CreateConfigContract(ContractList contractList);

        /// <summary>
        /// JobId is a string here, and in DeleteJobCustomer and GetJobLotStatus, while scenario and
        /// contract operations take an int JobId; clients must match the type of each operation.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        Entities.UserAccount GetJobCustomer(string JobId);

        [OperationContract]
        [WebInvoke(Method = "PUT")]
        bool UpdateJobCustomer(Entities.JobEntities.JobCustomer jobCustomer);

        [OperationContract]
        [WebInvoke(Method = "PUT")]
        bool PerformASpecToSales(Entities.JobEntities.JobToSpecSale jobToSpecSale);

        [OperationContract]
        [WebInvoke(Method = "DELETE")]
        bool DeleteJobCustomer(string JobId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        Entities.LotEntities.LotStatusCategory GetJobLotStatus(string JobId);

        /// <summary>
        /// POST with the entity as body; the int result is what the implementation returns for the
        /// new record.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST")]
        int CreateJobLotStatus(Entities.JobEntities.JobLotStatus jobLotStatus);

        [OperationContract]
        [WebInvoke(Method = "PUT")]
        bool UpdateJobLotStatus(Entities.JobEntities.JobLotStatus jobLotStatus);

        /// <summary>
        /// The whole JobLotStatus entity is sent as the DELETE body rather than an id in the URL.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE")]
        bool DeleteJobLotStatus(Entities.JobEntities.JobLotStatus jobLotStatus);


        /// <summary>
        /// The route is the template "MakeSalesContract", singular, not the method name, so HTTP
        /// clients must call that path.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "MakeSalesContract")]
        SalesContracts MakeSalesContracts(SalesContracts SalesContractsToCreate);

        /// <summary>
        /// The route "DeleteSalesContracts" differs from the method name
        /// DeletePendingSalesContract, and SalesContractsId is read from the request body.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteSalesContracts")]
        bool DeletePendingSalesContract(int SalesContractsId);

        /// <summary>
        /// SalesContractsId travels as the POST body because the template holds no variable.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "MarkSalesContractSigned")]
        bool MarkSalesContractSigned(int SalesContractsId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<SalesContracts> GetAllSalesContracts();

        /// <summary>
        /// Declared as a GET, so salesContractId and approvingUserId come from the query string.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        int ApproveSalesContract(int salesContractId, Guid approvingUserId);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddContractDocumentToSalesContract")]
        ContractDocumentsToSalesContracts AddContractDocumentToSalesContract(ContractDocumentsToSalesContracts contractDocumentsToSalesContracts);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "RemoveContractDocumentToSalesContract")]
        bool RemoveContractDocumentToSalesContract(ContractDocumentsToSalesContracts contractDocumentsToSalesContracts);

        /// <summary>
        /// Each byte array is one file, and the default serializers write byte arrays as base64
        /// text, so the response grows by about a third over the raw bytes.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<byte[]> GetContractFiles(int salesContractId);

        /// <summary>
        /// contractId is a short, so its query value must lie in -32768 to 32767 or conversion
        /// fails before the call.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        byte[] GetContractFileToSalesContract(int salesContractId, short contractId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<SalesOptionType> GetOptionTypes();

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<OptionRoom> GetOptionRooms();

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        OptionRoom GetOptionRoomByOptionId(int OptionId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Entities.MiscEntities.EmailTemplate> GetAllEmailTemplates();

        /// <summary>
        /// SaveEmailTemplate and EmailSend both take an EmailTemplate as the whole POST body.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "SaveEmailTemplate")]
        bool SaveEmailTemplate(Entities.MiscEntities.EmailTemplate arg);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "EmailSend")]
        bool EmailSend(Entities.MiscEntities.EmailTemplate Args);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Entities.MiscEntities.CustomContentField> GetAllPossibleCustomFieldsForAJob();

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Entities.MiscEntities.ScenarioCustomField> GetScenarioCustomFieldValuesForScenarioId(int scenarioId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Entities.MiscEntities.CustomContentField> GetAllCustomContentFieldsByJobId(int jobId);

        /// <summary>
        /// name is matched from the query string, so callers URL-encode it.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Entities.MiscEntities.CustomContentField> GetAllCustomContentFieldsByCustomContentTypesName(string name);

        /// <summary>
        /// The parameters are (HousesId, CommunitiesId), the reverse of the (CommunityId, HouseId)
        /// order used by the option operations; query binding goes by name, but typed callers pass
        /// them by position.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<OptionConditionPrice> GetCommunityHouseOptionConditionalPrices(int HousesId, int CommunitiesId);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "UploadJobDocument")]
        bool UploadJobDocument(Entities.SalesEntities.SalesJobDocumentToUpload salesJobDocumentToUpload);

        /// <summary>
        /// The delete request is an object in the DELETE body, not an id in the path.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteJobDocument")]
        bool DeleteJobDocument(Entities.SalesEntities.SalesJobDocumentToDelete salesDocumentToDelete);

        /// <summary>
        /// salesJobDocumentFilesId is a Guid read from the query string.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        Entities.SalesEntities.SalesJobDocument GetJobDocument(Guid salesJobDocumentFilesId);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Entities.SalesEntities.SalesJobDocumentInformation> GetAllJobDocumentsInformation(int jobId);

        [OperationContract]
        [WebInvoke(Method = "POST")]
        bool InsertPathwayLogEntry(PathwayLogEntry pathwayLogEntry);

        /// <summary>
        /// The date filter object is sent as the DELETE body; a filter that fits no entries still
        /// yields a bool.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE")]
        bool DeletePathwayLogEntriesBetweenBeginDateToEndDate(PathwayLogEntryFilterDates pathwayLogEntryQueryDates);

        /// <summary>
        /// No parameters: the route is the operation name and the request has no body.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE")]
        bool DeleteAllPathwayLogEntries();

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<PathwayLogEntry> GetAllPathwayLogEntries();

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        PathwayLogEntry GetPathwayLogEntryById(int logEntryId);

        /// <summary>
        /// Declared as a POST because the filter is a complex object: WebGet parameters must
        /// convert from query text, so the date range has to travel in the body.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST")]
        List<PathwayLogEntry> GetPathwayLogEntriesBetweenBeginDateAndEndDate(PathwayLogEntryFilterDates pathwayLogEntryQueryDates);
    }
}
