/*
 * Defines community and division records for transfer. CommunityDivision is one flattened row
 * joining a community's fields with its division's fields under Community and Division prefixes.
 * Division carries the same division fields alone without prefixes, and two small classes pair a
 * status type id with its name. Every member is a plain DataMember, so zero ids, a false
 * CommunityPlanner and zero coordinates are all written, and with no Order set
 * DataContractSerializer writes members in alphabetical rather than declaration order.
 */
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Xml.Serialization;
namespace Pipeline.Shared.DataTypes.Entities
{
    /// <summary>
    /// DivisionId is the only link to a division. The division text fields are separate properties,
    /// so changing a Division object does not update a CommunityDivision filled from it.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class CommunityDivision
    {
        /// <summary>
        /// Member names become element names, so the capital ID in CommunityID and
        /// CommunityStatusID, unlike DivisionId, must be matched exactly by readers.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int CommunityID { get; set; }
        [System.Runtime.Serialization.DataMember]
        public int DivisionId { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityName { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityCode { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityCity { get; set; }
        /// <summary>
        /// Link fields such as this and CommunitySchoolDistrictLink are plain strings with no
        /// format check.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string CommunityCityLink { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityTownship { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityCounty { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityState { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityZip { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunitySchoolDistrict { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunitySchoolDistrictLink { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityComments { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityInfo { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityDrivingDirections { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityPicfile { get; set; }
        /// <summary>
        /// A plain bool that is always serialized, so false is sent explicitly rather than omitted.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public bool CommunityPlanner { get; set; }
        /// <summary>
        /// Decimal keeps the exact digits of these values; a community with neither set sends 0 for
        /// both.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal CommunityGLat { get; set; }
        [System.Runtime.Serialization.DataMember]
        public decimal CommunityGLng { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunitySitemapFile { get; set; }
        /// <summary>
        /// The status id and status name are stored separately, and nothing here keeps the name in
        /// step with the id.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int CommunityStatusID{ get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityStatus { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunitySlug { get; set; }

        // Division
        [System.Runtime.Serialization.DataMember]
        public string DivisionName { get; set; }

        /// <summary>
        /// These Division-prefixed members mirror the Division class one for one, with DivisionId
        /// for Id and Division_Slug for Slug.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string DivisionBrandName { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DivisionDescription { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DivisionReportingName { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DivisionAddress { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DivisionCity { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DivisionState { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DivisionZip { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DivisionPhone { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DivisionFax { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DivisionEmail { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DivisionServiceEmail { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal DivisionGLat { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal DivisionGLng { get; set; }

        /// <summary>
        /// DivisionGZoom is a decimal like the coordinates, so a fractional value survives the
        /// round trip.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal DivisionGZoom { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Division_Slug{ get; set; }
    }

    /// <summary>
    /// Pairs a phase status type id with its name; the column-style member names are also the wire
    /// element names.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class CommunityPhaseStatusType
    {
        [System.Runtime.Serialization.DataMember]
        public int CommunityPhaseStatusTypes_Id { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityPhaseStatusTypes_Name { get; set; }
    }

    /// <summary>
    /// Same shape as CommunityPhaseStatusType, for community status types.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class CommunityStatusType
    {
        [System.Runtime.Serialization.DataMember]
        public int CommunityStatusTypes_Id { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string CommunityStatusTypes_Name { get; set; }
    }

    /// <summary>
    /// Standalone division record. When copying to or from CommunityDivision, each member maps to
    /// its Division-prefixed twin, with Id to DivisionId and Slug to Division_Slug.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class Division
    {
        [System.Runtime.Serialization.DataMember]
        public int Id { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Name { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BrandName { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Description { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string ReportingName { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Address { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string City { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string State { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Zip { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Phone { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Fax { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Email { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string ServiceEmail { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal GLat { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal GLng { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal GZoom { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Slug { get; set; }
    }
}
