/*
 * WCF REST contract with two operations: GET APILogin returns a bool, and POST SubmitRejectFile
 * sends a PDFRejectFile body and returns a bool.
 */
using Pipeline.Shared.DataTypes.Entities.Sage;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Resources
{
    [ServiceContract]
    public interface ISageResource
    {
        [OperationContract]
        [WebGet(UriTemplate = "APILogin")]
        bool APILogin();

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "SubmitRejectFile")]
        bool SubmitRejectFile(PDFRejectFile pdfFile);
    }
}
