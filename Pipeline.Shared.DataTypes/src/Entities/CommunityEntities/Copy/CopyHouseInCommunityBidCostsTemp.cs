/*
 * Holds the same id pair as CopyHouseInCommunityBidCosts, plus a ClientID string on each row.
 */
namespace Pipeline.Shared.DataTypes.Entities.CommunityEntities.Copy
{
    public class CopyHouseInCommunityBidCostsTemp
    {
        public int Options_Id { get; set; }
        public int VendorsToBuildingPhases_Id { get; set; }
        public string ClientID { get; set; }
    }
}
