/*
 * Exposes a single GET operation, GetVersion, returning a string.
 */
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Resources
{
	[ServiceContract]
	public interface IGeneralResource
	{
		[OperationContract]
		[WebGet(UriTemplate = "GetVersion")]
		string GetVersion();
	}
}
