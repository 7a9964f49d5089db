/*
 * Holds only a community resource title, as a single string property.
 */
namespace Pipeline.Shared.DataTypes.Entities.CommunityEntities.Copy
{
    public class CopyResources
    {
        public string CommunityResources_Title { get; set; }
    }
}
