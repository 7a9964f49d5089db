/*
 * Declares read-only GET routes for spec homes and their resources. Homes can be listed whole,
 * fetched by id, or filtered by house, community or division, and each filter also comes with a
 * status variant; resources are listed per home, optionally by type. Every key, including status
 * and type, arrives as a string from a path segment.
 */
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;

using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Resources
{
  [ServiceContract]
  public interface ISpecHomeResource
  {

    [OperationContract, WebGet(UriTemplate = "GetAllSpecHomes")]
    List<SpecHome> GetAllSpecHomes();

    [OperationContract, WebGet(UriTemplate = "GetSpecHome/{SpecHomeId}")]
    SpecHome GetSpecHome(string SpecHomeId);

    [OperationContract, WebGet(UriTemplate = "GetSpecHomesByHouse/{HouseId}")]
    List<SpecHome> GetSpecHomesByHouse(string HouseId);

		/// <summary>
		/// Status is a path string, not an enum, so any text matches the route and its meaning is
		/// left to the implementation.
		/// </summary>
		[OperationContract, WebGet(UriTemplate = "GetSpecHomesByHouseIdAndStatus/{HouseId}/{SpecHomeStatus}")]
	  List<SpecHome> GetSpecHomesByHouseIdAndStatus(string HouseId, string SpecHomeStatus);

    [OperationContract, WebGet(UriTemplate = "GetSpecHomesByCommunity/{CommunityId}")]
    List<SpecHome> GetSpecHomesByCommunity(string CommunityId);

		[OperationContract, WebGet(UriTemplate = "GetSpecHomesByCommunityAndStatus/{CommunityId}/{SpecHomeStatus}")]
		List<SpecHome> GetSpecHomesByCommunityAndStatus(string CommunityId, string SpecHomeStatus);

    [OperationContract, WebGet(UriTemplate = "GetSpecHomesByDivision/{DivisionId}")]
    List<SpecHome> GetSpecHomesByDivision(string DivisionId);

		[OperationContract, WebGet(UriTemplate = "GetSpecHomesByDivisionAndStatus/{DivisionId}/{SpecHomeStatus}")]
		List<SpecHome> GetSpecHomesByDivisionAndStatus(string DivisionId, string SpecHomeStatus);

    [OperationContract, WebGet(UriTemplate = "GetSpecHomeResources/{SpecHomeId}")]
    List<SpecResource> GetSpecHomeResources(string SpecHomeId);

    /// <summary>
    /// The type segment is likewise a free string.
    /// </summary>
    [OperationContract, WebGet(UriTemplate = "GetSpecHomeResourcesByType/{SpecHomeId}/{SpecResourceType}")]
    List<SpecResource> GetSpecHomeResourcesByType(string SpecHomeId, string SpecResourceType);
  }
}
