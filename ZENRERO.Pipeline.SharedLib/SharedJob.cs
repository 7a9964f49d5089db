/*
 * Plain data classes for a job and the records it carries: house, community, lot, series, start
 * location, user account and profile, and status category. They hold no logic, so each property is
 * a public get/set that stays null, zero, false or Guid.Empty until a caller fills it. A job keeps
 * both the ids of its lot, house and community and the objects themselves, and a house carries its
 * own series beside the job's. Nothing in these classes links an id to its object or one copy to
 * another, so any code that fills them decides whether they agree.
 */
using System;
using System.Collections.Generic;

namespace ZENRERO.Pipeline.SharedLib
{
    /// <summary>
    /// A job (a house built on a lot) with its related records.
    /// </summary>
    public class SharedJob
    {
        public int Id { get; set; }
        public string Number { get; set; }
        public string Customer { get; set; }
        /// <summary>
        /// LotId, HouseId and CommunityId sit beside the Lot, House and Community objects below.
        /// Nothing keeps them equal to SharedLot.LotID, SharedHouse.HouseId or
        /// SharedCommunity.CommunityID, so a change to one must be made to the other by hand.
        /// </summary>
        public int LotId { get; set; }
        public int HouseId { get; set; }
        public int CommunityId { get; set; }
        public int ElevationId { get; set; }
        public string AdditionalOptions { get; set; }
        /// <summary>
        /// A Guid here, while SharedUserAccount.UserId is a string, so comparing the two needs a
        /// conversion such as Guid.Parse or ToString.
        /// </summary>
        public Guid UserId { get; set; }
        public int Status { get; set; }
        public int Reversed { get; set; }
        /// <summary>
        /// Both dates are strings, not DateTime, so they compare and sort as text and keep whatever
        /// format the sender wrote.
        /// </summary>
        public string StartDate { get; set; }
        public string CompletionDate { get; set; }
        public bool fp0 { get; set; }
        public bool fp1 { get; set; }
        public bool fp2 { get; set; }
        public Guid SalesId { get; set; }
        public decimal Price { get; set; }
        public string ImageOrig { get; set; }
        public string ImageThumb { get; set; }
        public int EstimateType { get; set; }
        public bool IsClosed { get; set; }
        public string Message { get; set; }
        /// <summary>
        /// House.Series and the job's own Series are separate references, and nothing here makes
        /// them point to the same series.
        /// </summary>
        public SharedHouse House { get; set; }
        public SharedCommunity Community { get; set; }
        public SharedLot Lot { get; set; }
        public SharedStartLocation StartsLocation { get; set; }
        public SharedSeries Series { get; set; }
        /// <summary>
        /// SharedUserAccount already inherits every SharedUserProfile property, so UserAccount and
        /// Profile can hold two different sets of names and addresses for one job.
        /// </summary>
        public SharedUserAccount UserAccount { get; set; }
        public SharedUserProfile Profile { get; set; }
        public SharedStatusCategory StatusCategory { get; set; }
    }

    /// <summary>
    /// A house plan.
    /// </summary>
    public class SharedHouse
    {
        public bool FloorPlanner { get; set; }
        public bool ExteriorDesigner { get; set; }
        public bool InteriorDesigner { get; set; }
        public bool MediaCenter { get; set; }
        public bool Options { get; set; }
        public int HouseId { get; set; }
        public string Name { get; set; }
        public string SalesName { get; set; }
        public string PlanNo { get; set; }
        public decimal BasePrice { get; set; }
        /// <summary>
        /// Each area is stored on its own; TotalSQF and HeatedSQF are not worked out from the floor
        /// figures, so nothing keeps them equal to any sum of the others.
        /// </summary>
        public int BasementSQF { get; set; }
        public int FirstSQF { get; set; }
        public int SecondSQF { get; set; }
        public int GarageSQF { get; set; }
        public int HeatedSQF { get; set; }
        public int TotalSQF { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// Stories, Bedrooms, Bathrooms and Garage are held as text, not numbers, so a caller must
        /// parse them before computing with them.
        /// </summary>
        public string Stories { get; set; }
        public string Bedrooms { get; set; }
        public string Bathrooms { get; set; }
        public string Garage { get; set; }
        public string HomeStyle { get; set; }
        public string PicFile { get; set; }
        public string PicFile2 { get; set; }
        public string ImgBasement { get; set; }
        public string ImgFirstFloor { get; set; }
        public string ImgSecondFloor { get; set; }
        public SharedSeries Series { get; set; }
    }

    /// <summary>
    /// A community.
    /// </summary>
    public class SharedCommunity
    {
        public int CommunityID { get; set; }
        public int DivisionId { get; set; }
        public string CommunityName { get; set; }
        public string CommunityCode { get; set; }
        public string CommunityCity { get; set; }
        public string CommunityCityLink { get; set; }
        public string CommunityTownship { get; set; }
        public string CommunityCounty { get; set; }
        public string CommunityState { get; set; }
        public string CommunityZip { get; set; }
        public string CommunitySchoolDistrict { get; set; }
        public string CommunitySchoolDistrictLink { get; set; }
        public string CommunityComments { get; set; }
        public string CommunityInfo { get; set; }
        public string CommunityDrivingDirections { get; set; }
        public string CommunityPicfile { get; set; }
        public bool CommunityPlanner { get; set; }
        /// <summary>
        /// Coordinates are decimal, not double, so they keep the exact digits given but need a cast
        /// for any double-based math.
        /// </summary>
        public decimal CommunityGLat { get; set; }
        public decimal CommunityGLng { get; set; }
        public string CommunitySitemapFile { get; set; }
        public int CommunityStatusID { get; set; }
        public string CommunityStatus { get; set; }
        public string CommunitySlug { get; set; }
    }

    /// <summary>
    /// A lot of a community.
    /// </summary>
    public class SharedLot
    {
        /// <summary>
        /// Null until set, so a caller must check it before enumerating.
        /// </summary>
        public List<int> AllowablePlans { get; set; }
        public int LotID { get; set; }
        public string LotNum { get; set; }
        public int CommunityId { get; set; }
        /// <summary>
        /// A short, unlike the int ids around it, so a value above 32767 does not fit.
        /// </summary>
        public short CommunityPhaseId { get; set; }
        public int CommunityStatusCategoryId { get; set; }
        public decimal LotCost { get; set; }
        public decimal LotPremium { get; set; }
        public decimal LotMarkup { get; set; }
        /// <summary>
        /// LotTotal is stored, not computed from LotCost, LotPremium and LotMarkup, so it changes
        /// only when it is set.
        /// </summary>
        public decimal LotTotal { get; set; }
        public decimal LotAcre { get; set; }
        public decimal LotWidth { get; set; }
        public decimal LotDepth { get; set; }
        public string LotAddress { get; set; }
        public string LotCity { get; set; }
        public string LotState { get; set; }
        public string LotZip { get; set; }
        public decimal Lotlat { get; set; }
        public decimal LotLong { get; set; }
        public int LotStatusSystem_Id { get; set; }
        public int LotStatusCategories_Id { get; set; }
        public int LotIcons_Id { get; set; }
        public string LotStatusSales_Name { get; set; }
        public string LotStatusSystem_Name { get; set; }
        public int LotIconSets_Id { get; set; }
        public string LotIcons_File { get; set; }
        public bool IsSelectable { get; set; }
    }

    /// <summary>
    /// A series of house plans.
    /// </summary>
    public class SharedSeries
    {
        public int SeriesId { get; set; }
        public string Title { get; set; }
        public string Code { get; set; }
        public string Description { get; set; }
    }

    /// <summary>
    /// A named status; Order is the sort position.
    /// </summary>
    public class SharedStatusCategory
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public int Order { get; set; }
    }

    /// <summary>
    /// The location a job starts from, and its parent.
    /// </summary>
    public class SharedStartLocation
    {
        public int LocationId { get; set; }
        public string LocationName { get; set; }
        public string LocationPath { get; set; }
        public string LocationEmail { get; set; }
        /// <summary>
        /// The parent is flattened into this object rather than held as a nested
        /// SharedStartLocation, so only one level of parent can be carried.
        /// </summary>
        public int ParentLocationId { get; set; }
        public string ParentLocationName { get; set; }
        public string ParentLocationPath { get; set; }
        public string ParentLocationEmail { get; set; }
    }

    /// <summary>
    /// The personal details of a user.
    /// </summary>
    public class SharedUserProfile
    {
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string Phone { get; set; }
        public string Ext { get; set; }
        public string Cell { get; set; }
        public string Fax { get; set; }
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public string City { get; set; }
        public string State { get; set; }
        public string Zip { get; set; }
        public string Prefix { get; set; }
        public string Suffix { get; set; }
        public string CobuyerFirstName { get; set; }
        public string CobuyerLastName { get; set; }
        public string CobuyerPrefix { get; set; }
        public string CobuyerSuffix { get; set; }
    }

    /// <summary>
    /// A user account with its profile (inherited, as in the entities) and permissions.
    /// </summary>
    public class SharedUserAccount : SharedUserProfile
    {
        /// <summary>
        /// A string here, while SharedJob.UserId is a Guid; the same user can appear in both forms.
        /// </summary>
        public string UserId { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public string Role { get; set; }
        public string Email { get; set; }
        public string Message { get; set; }
        public string CurrentPassword { get; set; }
        /// <summary>
        /// Null until set, so a caller must check it before enumerating or adding.
        /// </summary>
        public List<SharedPermission> Permissions { get; set; }
    }

    /// <summary>
    /// A permission a user account holds.
    /// </summary>
    public class SharedPermission
    {
        public string PermissionName { get; set; }
        public string PermissionsDescriptions { get; set; }
    }
}
