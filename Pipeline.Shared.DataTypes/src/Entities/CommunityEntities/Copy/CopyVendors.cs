/*
 * Single Vendors_Id holder, one per vendor row being copied.
 */
namespace Pipeline.Shared.DataTypes.Entities.CommunityEntities.Copy
{
    public class CopyVendors
    {
        public int Vendors_Id { get; set; }
    }
}
