/*
 * Carries one Options_Id and VendorsToBuildingPhases_Id pair for copying bid costs.
 */
namespace Pipeline.Shared.DataTypes.Entities.CommunityEntities.Copy
{
    public class CopyHouseInCommunityBidCosts
    {
        public int Options_Id { get; set; }
        public int VendorsToBuildingPhases_Id { get; set; }
    }
}
