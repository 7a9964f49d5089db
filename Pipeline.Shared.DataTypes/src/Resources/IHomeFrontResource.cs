/*
 * Declares GET operations that return bill-of-materials records for a house, a community or both,
 * plus a list of products with building phases. Inputs bind from path segments by name, so
 * HouseBOM/101/ABC gives HouseNumber 101 and CommunityCode ABC.
 */
using System.ServiceModel;
using Pipeline.Shared.DataTypes.Entities.HomeFront;
using System.Collections.Generic;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Resources
{
	[ServiceContract]
	public interface IHomeFrontResource
	{
		[OperationContract]
		[WebGet(UriTemplate = "HouseAndGlobalBOM/{HouseNumber}/{CommunityCode}")]
		List<HouseBOMRecord> HouseAndGlobalBOM(string HouseNumber, string CommunityCode);

		[OperationContract]
		[WebGet(UriTemplate = "HouseBOM/{HouseNumber}/{CommunityCode}")]
		List<HouseBOMRecord> HouseBOM(string HouseNumber, string CommunityCode);

		[OperationContract]
		[WebGet(UriTemplate = "GlobalBOM/{CommunityCode}")]
		List<HouseBOMRecord> GlobalBOM(string CommunityCode);

		/// <summary>
		/// The option numbers come first here, ahead of house and community, so this URL order
		/// differs from HouseBOM.
		/// </summary>
		[OperationContract]
		[WebGet(UriTemplate = "FilteredHouseBOM/{OptionNumbers}/{HouseNumber}/{CommunityCode}")]
		List<HouseBOMRecord> FilteredHouseBOM(string OptionNumbers, string HouseNumber, string CommunityCode);

		[OperationContract]
		[WebGet(UriTemplate = "ProductsAndBuildingPhases")]
		List<ProductBuildingPhase> ProductsAndBuildingPhases();
	}
}
