/*
 * Single BuildingPhases_Id holder, one per vendor assignment being copied.
 */
namespace Pipeline.Shared.DataTypes.Entities.CommunityEntities.Copy
{
    public class CopyVendorAssignments
    {
        public int BuildingPhases_Id { get; set; }
    }
}
