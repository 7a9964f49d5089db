/*
 * Declares the WCF REST contract for divisions and their links to communities. Add, update and
 * delete return an int, and the link operations return a bool. WCF binds path segments only to
 * string parameters, so DeleteDivision takes its id as a string. GetDivision,
 * GetCommunitiesForDivision and GetCommunityDivision have no template, so each reads an int from
 * the query string, as in GetDivision?Divisions_Id=5.
 */
using Pipeline.Shared.DataTypes.Entities;
using Pipeline.Shared.DataTypes.Entities.DivisionEntities;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Resources
{
    [ServiceContract]
    public interface IDivisionsResource
    {
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddDivision")]
        int AddDivision(Division division);

        [OperationContract]
        [WebInvoke(Method = "PUT", UriTemplate = "UpdateDivision")]
        int UpdateDivision(Division division);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteDivision/{Divisions_Id}")]
        int DeleteDivision(string Divisions_Id);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        Division GetDivision(int Divisions_Id);

        [OperationContract]
        [WebGet(UriTemplate = "GetAllDivisions/{UserName}")]
        List<Division> GetAllDivisions(string UserName);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddCommunityToDivision")]
        bool AddCommunityToDivision(CommunityToDivision communityToDivision);

        /// <summary>
        /// Both ids come from the path and bind by name, so RemoveCommunityToDivision/3/12 gives
        /// Divisions_Id 3 and Communities_Id 12.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "RemoveCommunityToDivision/{Divisions_Id}/{Communities_Id}")]
        bool RemoveCommunityToDivision(string Divisions_Id, string Communities_Id);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Community> GetCommunitiesForDivision(int Divisions_Id);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<CommunityDivision> GetCommunityDivision(int Communities_Id);
    }
}
