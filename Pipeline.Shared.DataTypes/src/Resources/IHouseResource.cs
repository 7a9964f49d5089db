/*
 * Declares the WCF REST contract for houses, their options, elevations and resources, series, and
 * the link from a house to a community. Every operation except AddCommunityToHouse is bound to
 * GET, including adds, updates and deletes. Each input arrives as a string path segment, including
 * counts, square footage and prices, so the service has to parse them. Reads return entities or
 * lists. House and option writes return a bool, while AddHouse and the series writes return an
 * int. Several operations come in variants keyed by id, number or name, so a caller can use
 * whichever key it holds.
 */
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;
using System.Runtime.Serialization.Json;

namespace Pipeline.Shared.DataTypes.Resources
{
    /// <summary>
    /// RESTFul service contract for houses
    /// </summary>
    [ServiceContract]
    public interface IHouseResource
    {
        /// <summary>
        /// For testing purposes only
        /// </summary>
        /// <returns>string</returns>
        [OperationContract]
        [WebGet(UriTemplate = "helloworld")]
        string HelloWorld();

        /// <summary>
        /// Gets a list of all houses
        /// </summary>
        /// <returns>A list of all of the houses</returns>
        [OperationContract]
        [WebGet(UriTemplate = "GetAllHouses")]
        List<House> GetAllHouses();

        /// <summary>
        /// Gets a house by its name
        /// </summary>
        /// <param name="houseName">House name</param>
        /// <returns>House</returns>
        [OperationContract]
        [WebGet(UriTemplate = "GetHouseByName/{houseName}")]
        House GetHouseByName(string houseName);


        /// <summary>
        /// Gets a house by its number
        /// </summary>
        /// <param name="houseNumber">House number</param>
        /// <returns>House</returns>
        [OperationContract]
        [WebGet(UriTemplate = "GetHouseByNumber/{houseNumber}")]
        House GetHouseByNumber(string houseNumber);


		/// <summary>
		/// Keyed by house id. GetHouseOptionsByNumber below returns the same element type, looked
		/// up by house number instead.
		/// </summary>
		[OperationContract]
		[WebGet(UriTemplate = "GetHouseOptions/{houseId}")]
		List<StructuralHouseOption> GetHouseOptions(string houseId);

        
		[OperationContract]
		[WebGet(UriTemplate = "GetHouseOptionsByNumber/{houseNumber}")]
		List<StructuralHouseOption> GetHouseOptionsByNumber(string houseNumber);

        /// <summary>
        /// Gets the list of house elevation options
        /// </summary>
        /// <param name="houseId">Selected house identity value</param>
        /// <returns>A list of house elevation options</returns>
        [OperationContract]
        [WebGet(UriTemplate = "GetHouseElevations/{houseId}")]
        List<StructuralHouseOption> GetHouseElevations(string houseId);

        /// <summary>
        /// GetHouseResourcesByType adds a second segment after the house id to restrict the lookup
        /// by resource type.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetHouseResources/{houseId}")]
        List<HouseResource> GetHouseResources(string houseId);

        [OperationContract]
        [WebGet(UriTemplate = "GetHouseResourcesByType/{houseId}/{resourceType}")]
        List<HouseResource> GetHouseResourcesByType(string houseId, string resourceType);

        /// <summary>
        /// Takes 24 path segments, from plan number through sales name, and each one binds to the
        /// parameter of the same name. Text fields such as the name or info must be URL-encoded so
        /// that each stays within one segment. A value holding a '/' would add a segment, and the
        /// URL would then no longer match this template. Unlike the update calls, it takes the
        /// series as series_Id.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddHouse/{houses_PlanNo}/{houses_Name}/{houses_BasePrice}/{houses_BasementSQF}/{houses_HeatedSQF}/{houses_GarageSQF}/{houses_FirstSQF}/{houses_SecondSQF}/{houses_TotalSQF}/{houses_FloorPlanner}/{houses_ExteriorDesigner}/{houses_InteriorDesigner}/{houses_MediaCenter}/{houses_Options}/{houses_Info}/{houses_PicFile}/{houses_PicFile2}/{houses_Stories}/{houses_HomeStyle}/{houses_Bedrooms}/{houses_Bathrooms}/{houses_Garage}/{series_Id}/{sales_name}")]
        int AddHouse(string houses_PlanNo, string houses_Name, string houses_BasePrice, string houses_BasementSQF, string houses_HeatedSQF, string houses_GarageSQF, string houses_FirstSQF, string houses_SecondSQF, string houses_TotalSQF, string houses_FloorPlanner, string houses_ExteriorDesigner, string houses_InteriorDesigner, string houses_MediaCenter, string houses_Options, string houses_Info, string houses_PicFile, string houses_PicFile2, string houses_Stories, string houses_HomeStyle, string houses_Bedrooms, string houses_Bathrooms, string houses_Garage, string series_Id, string sales_name);

        /// <summary>
        /// Keys the option by option number and house number, with story, square footage and price
        /// as the remaining segments. AddUpdateOptionById below takes the same five segments keyed
        /// by ids.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddUpdateOptionByNumber/{optionNumber}/{houseNumber}/{story}/{sqft}/{price}")]
        bool AddUpdateOptionByNumber(string optionNumber, string houseNumber, string story, string sqft, string price);

        [OperationContract]
        [WebGet(UriTemplate = "AddUpdateOptionById/{optionId}/{houseId}/{story}/{sqft}/{price}")]
        bool AddUpdateOptionById(string optionId, string houseId, string story, string sqft, string price);

        /// <summary>
        /// Carries 17 segments and names the series by seriesName. UpdateHouseById below adds the
        /// id first, for 18 in all. Neither takes the designer, media center, options, info or
        /// picture fields that AddHouse accepts.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "UpdateHouseByNumber/{name}/{number}/{description}/{seriesName}/{basementSQF}/{heatedSQF}/{garageSQF}/{firstSQF}/{secondSQF}/{totalSQF}/{stories}/{homeStyle}/{bedrooms}/{bathrooms}/{garage}/{basePrice}/{sales_name}")]
        bool UpdateHouseByNumber(string name, string number, string description, string seriesName, string basementSQF, string heatedSQF, string garageSQF, string firstSQF, string secondSQF, string totalSQF, string stories, string homeStyle, string bedrooms, string bathrooms, string garage, string basePrice, string sales_name);

        [OperationContract]
        [WebGet(UriTemplate = "UpdateHouseById/{id}/{name}/{number}/{description}/{seriesName}/{basementSQF}/{heatedSQF}/{garageSQF}/{firstSQF}/{secondSQF}/{totalSQF}/{stories}/{homeStyle}/{bedrooms}/{bathrooms}/{garage}/{basePrice}/{sales_name}")]
        bool UpdateHouseById(string id, string name, string number, string description, string seriesName, string basementSQF, string heatedSQF, string garageSQF, string firstSQF, string secondSQF, string totalSQF, string stories, string homeStyle, string bedrooms, string bathrooms, string garage, string basePrice, string sales_name);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteHouseById/{houseId}")]
        bool DeleteHouseById(string houseId);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteHouseByNumber/{number}")]
        bool DeleteHouseByNumber(string number);

        /// <summary>
        /// Option removal comes in three forms, by option id, name or number. Each one is scoped by
        /// house number rather than house id.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "RemoveOptionById/{optionId}/{houseNumber}")]
        bool RemoveOptionById(string optionId, string houseNumber);

        [OperationContract]
        [WebGet(UriTemplate = "RemoveOptionByName/{optionName}/{houseNumber}")]
        bool RemoveOptionByName(string optionName, string houseNumber);

        [OperationContract]
        [WebGet(UriTemplate = "RemoveOptionByNumber/{optionNumber}/{houseNumber}")]
        bool RemoveOptionByNumber(string optionNumber, string houseNumber);

        [OperationContract]
        [WebGet(UriTemplate = "GetSeries/{seriesId}")]
        Series GetSeries(string seriesId);

        [OperationContract]
        [WebGet(UriTemplate = "GetAllSeries")]
        List<Series> GetAllSeries();

        /// <summary>
        /// UpdateSeries takes the same three fields with seriesId first, and DeleteSeries takes
        /// only the id.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddSeries/{seriesTitle}/{seriesCode}/{seriesDescription}")]
        int AddSeries(string seriesTitle, string seriesCode, string seriesDescription);

        [OperationContract]
        [WebGet(UriTemplate = "UpdateSeries/{seriesId}/{seriesTitle}/{seriesCode}/{seriesDescription}")]
        int UpdateSeries(string seriesId, string seriesTitle, string seriesCode, string seriesDescription);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteSeries/{seriesId}")]
        int DeleteSeries(string seriesId);

        /// <summary>
        /// The only POST in this contract, yet both ids still come from the path, so the request
        /// carries no body parameter.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "AddCommunityToHouse/{houseId}/{communityId}")]
        bool AddCommunityToHouse(string houseId, string communityId);
    }
}
