/*
 * Pairs a Contracts_Id with an IsPreSelected flag for each copied contract document.
 */
namespace Pipeline.Shared.DataTypes.Entities.CommunityEntities.Copy
{
    public class CopySalesContractDocuments
    {
        public int Contracts_Id { get; set; }
        public bool IsPreSelected { get; set; }
    }
}
