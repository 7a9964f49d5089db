/*
 * Row shape for copying a house into a community: two ids, a decimal price and free-text notes.
 */
namespace Pipeline.Shared.DataTypes.Entities.CommunityEntities.Copy
{
    public class CopyHouses
    {
        public int Houses_Id { get; set; }
        public int HousesInCommunity_Id { get; set; }
        public decimal HousesInCommunity_Price { get; set; }
        public string HousesInCommunity_Notes { get; set; }
    }
}
