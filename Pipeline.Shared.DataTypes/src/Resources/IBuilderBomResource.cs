/*
 * Exposes house and job bill-of-materials data, house product links, BIM imports and comparison
 * groups as a WCF REST contract. Identifiers arrive as string URL path segments. Entities, option
 * id arrays and BIM import data arrive in the request body. The BOM lookups fix XML for both
 * request and response, and an operation without a UriTemplate is reached at its method name.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Resources
{
    [ServiceContract]
    public interface IBuilderBomResource
    {
        #region HouseOption Methods

        /// <summary>
        /// Both ids are path segments, so GetHouseOptions/12/3 binds HousesId "12" and
        /// CommunitiesId "3" as strings.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetHouseOptions/{HousesId}/{CommunitiesId}")]
        List<HouseOption> GetHouseOptions(string HousesId, string CommunitiesId);
		#endregion

        /// <summary>
        /// In the template, OptionsIds is literal text. The string array is read from the bare XML
        /// body, and includeGlobals comes from the last path segment as text such as "true". The C#
        /// defaults of null and "false" apply only to code calling through this interface, not to
        /// HTTP requests.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "GetHouseBOM/{HousesId}/{CommunitiesId}/OptionsIds/{includeGlobals}", BodyStyle = WebMessageBodyStyle.Bare, RequestFormat = WebMessageFormat.Xml, ResponseFormat = WebMessageFormat.Xml)]
        plusminus GetHouseBOM(string HousesId, string CommunitiesId, string[] OptionsIds = null, string includeGlobals = "false");

        [OperationContract]
        [WebGet(UriTemplate = "GetHouseBomByCommunityAndOptionId/{Houses_Id}/{Communities_Id}/{Options_Id}", BodyStyle = WebMessageBodyStyle.Bare, RequestFormat = WebMessageFormat.Xml, ResponseFormat = WebMessageFormat.Xml)]
        List<HouseBOMRecord> GetHouseBomByCommunityAndOptionId(string Houses_Id, string Communities_Id, string Options_Id);

        [OperationContract]
        [WebGet(UriTemplate = "GetHouseBomByCommunityId/{Houses_Id}/{Communities_Id}", BodyStyle = WebMessageBodyStyle.Bare, RequestFormat = WebMessageFormat.Xml, ResponseFormat = WebMessageFormat.Xml)]
        List<HouseBOMRecord> GetHouseBomByCommunityId(string Houses_Id, string Communities_Id);

        [OperationContract]
        [WebGet(UriTemplate = "GetBIMImportById/{BIMImport_Id}")]
        BIMImport GetBIMImportById(string BIMImport_Id);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteBIMImportById/{BIMImport_Id}", BodyStyle = WebMessageBodyStyle.Bare)]
        bool DeleteBIMImportById(string BIMImport_Id);

        /// <summary>
        /// Two lookups return the same JobBOMRecord list as XML, one keyed by Jobs_Id and one by
        /// Job_Number, both taken from the path.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetJobBomByJobId/{Jobs_Id}", BodyStyle = WebMessageBodyStyle.Bare, RequestFormat = WebMessageFormat.Xml, ResponseFormat = WebMessageFormat.Xml)]
        List<JobBOMRecord> GetJobBomByJobId(string Jobs_Id);

        [OperationContract]
        [WebGet(UriTemplate = "GetJobBomByJobNumber/{Job_Number}", BodyStyle = WebMessageBodyStyle.Bare, RequestFormat = WebMessageFormat.Xml, ResponseFormat = WebMessageFormat.Xml)]
        List<JobBOMRecord> GetJobBomByJobNumber(string Job_Number);


        #region HouseProductsToHouse methods

        /// <summary>
        /// Add products to the House domain objects with defined options (aka blueprint or Model)
        /// Request must be XML
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddHouseProducts?MaterialFileXML={MaterialFileXML}", BodyStyle = WebMessageBodyStyle.Bare, RequestFormat = WebMessageFormat.Xml, ResponseFormat = WebMessageFormat.Xml)]
        bool AddHouseProducts(string MaterialFileXML);

        /// <summary>
        /// Add one house products to the House domain objects with defined options (aka blueprint or Model)
        /// Request must be XML
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddHouseProduct")]
        int AddHouseProduct(ProductToHouse ProductsToHouse);

        /// <summary>
        /// Reads ProductToHouse records for a house. GetHouseProductsByOptionId adds an option
        /// segment, and GetHouseProductById takes the link record's own id instead.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetHouseProducts/{HousesId}")]
        List<ProductToHouse> GetHouseProducts(string HousesId);

        [OperationContract]
        [WebGet(UriTemplate = "GetHouseProductById/{ProductsToHousesId}")]
        ProductToHouse GetHouseProductById(string ProductsToHousesId);

        [OperationContract]
        [WebGet(UriTemplate = "GetHouseProductsByOptionId/{HousesId}/{OptionsId}")]
        List<ProductToHouse> GetHouseProductsByOptionId(string HousesId, string OptionsId);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "UpdateHouseProduct")]
        bool UpdateHouseProduct(ProductToHouse ProductsToHouse);

        /// <summary>
        /// Uses HTTP DELETE with the whole ProductToHouse in the request body, while
        /// DeleteHouseProductById below takes only the id from the path.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteHouseProduct")]        
        bool DeleteHouseProduct(ProductToHouse ProductsToHouse);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteHouseProductById/{ProductsToHousesId}")]
        bool DeleteHouseProductById(string ProductsToHousesId);
		#endregion

        /// <summary>
        /// With no UriTemplate, this is reached by POST at ImportBIMQuantities, and the bare body
        /// is deserialized into one BIMImport.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.Bare)]
        bool ImportBIMQuantities(BIMImport data);

        [OperationContract]
        [WebGet(UriTemplate = "GetComparisonGroups/{HousesId}")]
        List<ComparisonGroup> GetComparisonGroups(string HousesId);

        [OperationContract]
        [WebGet(UriTemplate = "GetBIMImportFile/{HousesId}")]
        List<BIMImportFile> GetBIMImportFile(string HousesId);

        [OperationContract]
        [WebGet(UriTemplate = "GetBIMImportPreview/{BIMImport_Id}")]
        BIMImportPreview GetBIMImportPreview(string BIMImport_Id);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "InitiateComparison")]
        List<int> InitiateComparison(BIMImportCalculateComparisonData data);

        /// <summary>
        /// A bare body style allows only one body parameter. That works here because HousesId is
        /// bound from the path and only data comes from the body. DeleteImportComparisonGroup uses
        /// the same split under HTTP DELETE.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddUpdateComparisonGroup/{HousesId}", BodyStyle = WebMessageBodyStyle.Bare)]
        int AddUpdateComparisonGroup(string HousesId, ComparisonGroup data);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteImportComparisonGroup/{HousesId}", BodyStyle = WebMessageBodyStyle.Bare)]
        int DeleteImportComparisonGroup(string HousesId, ComparisonGroup data);
    }
}
