/*
 * Plain holder of a single HousesInCommunity_Id, used by the copy operations.
 */
namespace Pipeline.Shared.DataTypes.Entities.CommunityEntities.Copy
{
    public class CopyHouseOptions
    {
        public int HousesInCommunity_Id { get; set; }
    }
}
