/*
 * Declares the WCF REST contract for jobs. It covers lookups by number or id, structural and
 * custom options, documents, job lists per user name, notification triggers and configuration
 * writes. Reads and notification calls are GETs with every input in the path. The two
 * configuration writes are POSTs with wrapped bodies. Notification and configuration calls return
 * an int.
 */
using Pipeline.Shared.DataTypes.Entities;
using Pipeline.Shared.DataTypes.Entities.HomeFront;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Resources
{
    /// <summary>
    /// RESTFul service contract for jobs
    /// </summary>
    [ServiceContract]
    public interface IJobResource
    {
        [OperationContract]
        [WebGet(UriTemplate = "GetJobByNumber/{JobsNumber}")]
        Job GetJobByNumber(string JobsNumber);

        [OperationContract]
        [WebGet(UriTemplate = "GetJobById/{JobsId}")]
        Job GetJobById(string JobsId);

        [OperationContract]
        [WebGet(UriTemplate = "GetJobOptions/{JobsId}")]
        List<StructuralOption> GetJobOptions(string JobsId);

        [OperationContract]
        [WebGet(UriTemplate = "GetJobCustomOptions/{JobsId}")]
        List<CustomOption> GetJobCustomOptions(string JobsId);

        /// <summary>
        /// The ThruConfigNumber variants repeat the option lookups with Config_Number as a second
        /// segment after the job id.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetJobCustomOptionsThruConfigNumber/{JobsId}/{Config_Number}")]
        List<CustomOption> GetJobCustomOptionsThruConfigNumber(string JobsId, string Config_Number);

        [OperationContract]
        [WebGet(UriTemplate = "GetJobOptionsThruConfigNumber/{JobsId}/{Config_Number}")]
        List<StructuralOption> GetJobOptionsThruConfigNumber(string JobsId, string Config_Number);


        [OperationContract]
        [WebGet(UriTemplate = "GetJobDocuments/{JobsId}")]
        List<Document> GetJobDocuments(string JobsId);

        [OperationContract]
        [WebGet(UriTemplate = "SendNotification_ReadyForCad/{JobNumber}")]
        int SendNotification_ReadyForCad(string JobNumber);

        [OperationContract]
        [WebGet(UriTemplate = "SendNotification_HaveSalesUpdate/{JobNumber}")]
        int SendNotification_HaveSalesUpdate(string JobNumber);

        [OperationContract]
        [WebGet(UriTemplate = "SendNotification_DocsUploaded/{JobNumber}")]
        int SendNotification_DocsUploaded(string JobNumber);

        [OperationContract]
        [WebGet(UriTemplate = "SendNotification_DocsUploadedForVendor/{JobNumber}")]
        int SendNotification_DocsUploadedForVendor(string JobNumber);

        /// <summary>
        /// Because the body style is Wrapped, Job and JobConfigOptions are read from the request
        /// body as members named after those parameters. ConfigNumber comes from the path. The
        /// literal segments Job and JobConfigOptions must appear in the URL but bind nothing. The
        /// int result is wrapped as well, under AddUpdateJobConfigurationResult.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddUpdateJobConfiguration/Job/{ConfigNumber}/JobConfigOptions", BodyStyle = WebMessageBodyStyle.Wrapped)]
        int AddUpdateJobConfiguration(Job Job, string ConfigNumber, JobConfigOption[] JobConfigOptions);

        /// <summary>
        /// This follows the same wrapped pattern. Job_Number and ConfigNumber come from the path,
        /// and only JobOptions is read from the body, as a member of that name.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddUpdateJobConfigOptions/{Job_Number}/{ConfigNumber}/JobOptions", BodyStyle = WebMessageBodyStyle.Wrapped)]
        int AddUpdateJobConfigOptions(string Job_Number, string ConfigNumber, JobConfigOption[] JobOptions);

        [OperationContract]
        [WebGet(UriTemplate = "GetAllJob/{UserName}")]
        List<Job> GetAllJob(string UserName);

        [OperationContract]
        [WebGet(UriTemplate = "GetAllActiveJobs/{UserName}")]
        List<Job> GetAllActiveJobs(string UserName);
    }
}
