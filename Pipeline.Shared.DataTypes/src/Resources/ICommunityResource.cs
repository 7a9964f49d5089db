/*
 * Exposes communities, their resources, houses, structural options, map tiles, lots and community
 * phases as one WCF REST contract. Lookups use HTTP GET, with ids either as path segments or as
 * query string values where no UriTemplate or a query template is given. Lots and phases are added
 * by POST, updated by PUT and removed by DELETE. Most writes return an int, and the map tile
 * lookup returns a Guid.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Resources
{
    [ServiceContract]
    public interface ICommunityResource
    {
        #region Community Methods
        
        /// <summary>
        /// All seventeen community fields arrive as strings from consecutive path segments matched
        /// by name, including the coordinates and the status type id. A request must supply them in
        /// the template's order.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddCommunity/{Communities_Name}/{Communities_Code}/{Communities_City}/{Communities_CityLink}/{Communities_Township}/{Communities_County}/{Communities_State}/{Communities_Zip}/{Communities_SchoolDistrict}/{Communities_SchoolDistrictLink}/{Communities_Info}/{Communities_DrivingDirections}/{Communities_CommunityPlanner}/{Communities_GLat}/{Communities_GLng}/{CommunityStatusTypes_Id}/{Communities_Slug}")]
        int AddCommunity(string Communities_Name, string Communities_Code, string Communities_City, string Communities_CityLink, string Communities_Township, string Communities_County, string Communities_State, string Communities_Zip, string Communities_SchoolDistrict, string Communities_SchoolDistrictLink, string Communities_Info, string Communities_DrivingDirections, string Communities_CommunityPlanner, string Communities_GLat, string Communities_GLng, string CommunityStatusTypes_Id, string Communities_Slug);

        /// <summary>
        /// {Username=sysadmin} is a UriTemplate default, so a request to GetAllCommunities with no
        /// final segment binds Username to "sysadmin". The users and by-status lookups carry the
        /// same default.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetAllCommunities/{Username=sysadmin}")]
        List<Community> GetAllCommunities(string Username);

        [OperationContract]
        [WebGet(UriTemplate = "GetUsersCommunities/{Username=sysadmin}")]
        List<Community> GetUsersCommunities(string Username);

        /// <summary>
        /// The status comes before the username, so GetCommunitiesByStatus/Active binds
        /// CommunityStatus "Active" and Username "sysadmin".
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetCommunitiesByStatus/{CommunityStatus}/{Username=sysadmin}")]
        List<Community> GetCommunitiesByStatus(string CommunityStatus, string Username);

        [OperationContract]
        [WebGet(UriTemplate = "GetCommunity/{CommunityId}")]
        Community GetCommunity(string CommunityId);
		#endregion

        #region CommunityResource Methods

        [OperationContract]
        [WebGet(UriTemplate = "GetCommunityResources/{CommunityId}")]
        List<CommunityResource> GetCommunityResources(string CommunityId);

        [OperationContract]
        [WebGet(UriTemplate = "GetCommunityResourcesByType/{CommunityId}/{ResourceType}")]
        List<CommunityResource> GetCommunityResourcesByType(string CommunityId, string ResourceType);
		#endregion

        #region CommunitySpecificHouse Methods
        
        [OperationContract]
        [WebGet(UriTemplate = "GetHousesByCommunity/{CommunityId}")]
        List<CommunitySpecificHouse> GetHousesByCommunity(string CommunityId);

        [OperationContract]
        [WebGet(UriTemplate = "GetHouseByCommunity/{CommunityId}/{HouseId}")]
        CommunitySpecificHouse GetHouseByCommunity(string CommunityId, string HouseId);

		#endregion

        #region StructuralOption Methods

        /// <summary>
        /// With no UriTemplate, the int parameters come from the query string, as in
        /// GetAvailableCommunityHouseOptions?Communities_Id=4&amp;Houses_Id=9. Text that is not an
        /// int fails conversion before the method runs.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<StructuralOption> GetAvailableCommunityHouseOptions(int Communities_Id, int Houses_Id);
        
        #endregion

        #region StructuralCommunityHouseOption Methods

        [OperationContract]
        [WebGet(UriTemplate = "GetCommunityHouseOptions/{CommunityId}/{HouseId}")]
        List<StructuralCommunityHouseOption> GetCommunityHouseOptions(string CommunityId, string HouseId);

        [OperationContract]
        [WebGet(UriTemplate = "GetCommunityHouseElevations/{CommunityId}/{HouseId}")]
        List<StructuralCommunityHouseOption> GetCommunityHouseElevations(string CommunityId, string HouseId);

		#endregion

        #region CommunityResource Methods
        /// <summary>
        /// Zoom and the tile coordinates stay as path strings, and the parameter names,
        /// YCoordindate included, must match the template variables. The result is a Guid.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetCommunityMapTileFileId/{Communities_Id}/{Zoom}/{XCoordinate}/{YCoordindate}")]
        Guid GetCommunityMapTileFileId(string Communities_Id, string Zoom, string XCoordinate, string YCoordindate);
        #endregion

        #region CustomGarbeRen Methods
        /// <summary>
        /// Lot writes use three verbs. POST to AddLot and PUT to UpdateLot carry a Lot in the body,
        /// DELETE takes only the id from the path, and all three return an int.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddLot")]
        int AddLot(Lot lot);

        [OperationContract]
        [WebInvoke(Method = "PUT")]
        int UpdateLot(Lot lot);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteLot/{LotId}")]
        int DeleteLot(string LotId);

        /// <summary>
        /// These lot lookups have no UriTemplate, so each is reached at its method name, with any
        /// int argument passed as a query value such as Lots_Id=7.
        /// </summary>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<Lot> GetLots(int Communities_Id);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<LotSystemStatus> GetSystemLotStatus();

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<LotResource> GetLotResources(int Lots_Id);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<CustomGarbeRen> GetCustomGarbeRens(int Lots_Id);
        #endregion

        #region CommunityPhaseToHouse Methods
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddCommunityPhaseToHouse")]
        int AddCommunityPhaseToHouse(CommunityPhaseToHouse lot);

        [OperationContract]
        [WebInvoke(Method = "PUT")]
        int UpdateCommunityPhaseToHouse(CommunityPhaseToHouse lot);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteCommunityPhaseToHouse/{PhaseId}/{HouseId}")]
        int DeleteCommunityPhaseToHouse(string PhaseId, string HouseId);

        /// <summary>
        /// Linking or unlinking a lot and a phase sends both ids as path segments with no body,
        /// POST to add and DELETE to remove.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddLotToCommunityPhase/{LotId}/{PhaseId}")]
        int AddLotToCommunityPhase(string LotId, string PhaseId);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "RemoveLotToCommunityPhase/{LotId}/{PhaseId}")]
        int RemoveLotToCommunityPhase(string LotId, string PhaseId);
         #endregion

        #region CommunityPhase Methods
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddCommunityPhase")]
        int AddCommunityPhase(CommunityPhase lot);

        [OperationContract]
        [WebInvoke(Method = "PUT")]
        int UpdateCommunityPhase(CommunityPhase lot);

        [OperationContract]
        [WebInvoke(Method = "DELETE", UriTemplate = "DeleteCommunityPhase/{PhaseId}")]
        int DeleteCommunityPhase(string PhaseId);


        /// <summary>
        /// The URL path is GetAllCommunityPhasesByCommunity rather than the method name, so clients
        /// must use the template path.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetAllCommunityPhasesByCommunity/{CommunityId}")]
        List<CommunityPhase> GetAllCommunityPhasesByCommunityId(string CommunityId);
        
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<CommunityPhase> GetAllCommunityPhases();

        /// <summary>
        /// Here the phase id is a query value kept as a string, as in
        /// GetCommunityPhase?CommunityPhase_Id=5. The plan and lot lookups below convert the same
        /// query value to short.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetCommunityPhase?CommunityPhase_Id={CommunityPhase_Id}")]
        CommunityPhase GetCommunityPhase(string CommunityPhase_Id);

        /// <summary>
        /// Because the parameter is a short, a value such as 40000 is out of range, cannot be
        /// converted, and fails the request before the method runs.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetAllPlansToCommunityPhase?CommunityPhase_Id={CommunityPhase_Id}")]
        List<CommunityPhaseToHouse> GetAllPlansToCommunityPhase(short CommunityPhase_Id);

        [OperationContract]
        [WebGet(UriTemplate = "GetAllLotsToCommunityPhase?CommunityPhase_Id={CommunityPhase_Id}")]
        List<CommunityPhaseToLot> GetAllLotsToCommunityPhase(short CommunityPhase_Id);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<CommunityStatusType> GetAllCommunityStatusTypes();

        [OperationContract]
        [WebGet(UriTemplate = "GetAllCommunityPhaseStatusTypes")]
        List<CommunityPhaseStatusType> GetAllCommunityPhaseStatusTypes();
        
        [OperationContract]
        [WebGet(UriTemplate = "GetSingleCommunityPhaseStatusTypeById?Types_Id={Types_Id}")]
        CommunityPhaseStatusType GetSingleCommunityPhaseStatusTypeById(int Types_Id);

        [OperationContract]
        [WebGet(UriTemplate = "GetSingleCommunityStatusTypeById?Types_Id={Types_Id}")]
        CommunityStatusType GetSingleCommunityStatusTypeById(int Types_Id);
		#endregion

	}
}
