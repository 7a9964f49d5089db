using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    /// <summary>
    /// A community record; the fields match the community part of CommunityDivision.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Community
    {
        [DataMember]
        public int CommunityID { get; set; }
        [DataMember]
        public int DivisionId { get; set; }
        [DataMember]
        public string CommunityName { get; set; }
        [DataMember]
        public string CommunityCode { get; set; }
        [DataMember]
        public string CommunityCity { get; set; }
        [DataMember]
        public string CommunityCityLink { get; set; }
        [DataMember]
        public string CommunityTownship { get; set; }
        [DataMember]
        public string CommunityCounty { get; set; }
        [DataMember]
        public string CommunityState { get; set; }
        [DataMember]
        public string CommunityZip { get; set; }
        [DataMember]
        public string CommunitySchoolDistrict { get; set; }
        [DataMember]
        public string CommunitySchoolDistrictLink { get; set; }
        [DataMember]
        public string CommunityComments { get; set; }
        [DataMember]
        public string CommunityInfo { get; set; }
        [DataMember]
        public string CommunityDrivingDirections { get; set; }
        [DataMember]
        public string CommunityPicfile { get; set; }
        [DataMember]
        public bool CommunityPlanner { get; set; }
        [DataMember]
        public decimal CommunityGLat { get; set; }
        [DataMember]
        public decimal CommunityGLng { get; set; }
        [DataMember]
        public string CommunitySitemapFile { get; set; }
        [DataMember]
        public int CommunityStatusID { get; set; }
        [DataMember]
        public string CommunityStatus { get; set; }
        [DataMember]
        public string CommunitySlug { get; set; }
    }

    /// <summary>
    /// A permission a user account holds.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Permission
    {
        [DataMember]
        public string PermissionName { get; set; }
        [DataMember]
        public string PermissionsDescriptions { get; set; }
    }

    /// <summary>
    /// The group a selection belongs to; SortOrder is its position.
    /// </summary>
    [DataContract(Namespace = "")]
    public class SelectionGroup
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public string Name { get; set; }
        [DataMember]
        public int SortOrder { get; set; }
    }

    /// <summary>
    /// An asset that a notebook entry points to.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Asset
    {
    }

    /// <summary>
    /// Base of the house and job bill-of-materials records.
    /// </summary>
    [DataContract(Namespace = "")]
    public class BOMRecord
    {
    }

    /// <summary>
    /// A phase of a community that houses and lots are assigned to.
    /// </summary>
    [DataContract(Namespace = "")]
    public class CommunityPhase
    {
    }

    /// <summary>
    /// Total cost of an option on a house in a community.
    /// </summary>
    [DataContract(Namespace = "")]
    public class HouseOptionTotalCostMapped
    {
    }

    /// <summary>
    /// A system status a lot can have.
    /// </summary>
    [DataContract(Namespace = "")]
    public class LotSystemStatus
    {
    }

    /// <summary>
    /// The room an option belongs to.
    /// </summary>
    [DataContract(Namespace = "")]
    public class OptionRoom
    {
    }

    /// <summary>
    /// A selection of an option with its full details.
    /// </summary>
    [DataContract(Namespace = "")]
    public class OptionSelectionFull
    {
    }

    /// <summary>
    /// Where an option comes from.
    /// </summary>
    [DataContract(Namespace = "")]
    public class OptionSourceType
    {
    }

    /// <summary>
    /// Links an option to its source type.
    /// </summary>
    [DataContract(Namespace = "")]
    public class OptionSourceTypeAssignment
    {
    }

    /// <summary>
    /// Assignment of an option to a house in a community.
    /// </summary>
    [DataContract(Namespace = "")]
    public class OptionToHouseToCommunity
    {
    }

    /// <summary>
    /// A use a product can be given.
    /// </summary>
    [DataContract(Namespace = "")]
    public class ProductUse
    {
    }

    /// <summary>
    /// A purchase order, the payload of the purchase order events.
    /// </summary>
    [DataContract(Namespace = "")]
    public class PurchaseOrder
    {
    }

    /// <summary>
    /// A tax group, the payload of the tax group events.
    /// </summary>
    [DataContract(Namespace = "")]
    public class TaxGroup
    {
    }

    /// <summary>
    /// A vendor, the payload of the vendor events.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Vendor
    {
    }
}
