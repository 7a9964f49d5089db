/*
 * Extension methods that copy values from one object graph into another, mostly from Entities
 * types into SharedLib types, with both directions written out for comparison groups, comparison
 * group options and BIM import products. Each CopyData changes its receiver in place, and it
 * returns without touching the receiver when the source argument is null. A nested object is
 * handled by creating the target child only if it is missing and then calling that child's own
 * CopyData. A single Job copy therefore runs down into house, series, community, lot, start
 * location, user account, profile and status category. Collections are filled in one of two ways:
 * selection lists are appended to, while comparison group options and BIM parameters and element
 * IDs are replaced by a newly built list.
 */
using System.Collections.Generic;
using System.Linq;
using Entities = Pipeline.Shared.DataTypes.Entities;
using SharedLib = ZENRERO.Pipeline.SharedLib;

namespace PipelineShell.Helpers
{
    /// <summary>
    /// Copies a Selection entity into a SharedSelection, including its group and its resource list.
    /// </summary>
    internal static class SharedSelectionExtension
    {
        /// <summary>
        /// Fills the receiver from selection and leaves any receiver fields that have no
        /// counterpart in this method unchanged.
        /// </summary>
        internal static void CopyData(this SharedLib.SharedSelection pSelection, Entities.Selection selection)
        {
            // A null source leaves the receiver exactly as it was, including a null Group or
            // Resources.
            if (selection == null)
                return;

            pSelection.Id = selection.Id;
            pSelection.Name = selection.Name;
            pSelection.IsCustomizable = selection.IsCustomizable;

            // The child is created before the nested copy, so a null selection.Group still leaves
            // the target holding an empty SharedSelectionGroup rather than null, because the group
            // CopyData returns early on a null source.
            if (pSelection.Group == null)
                pSelection.Group = new SharedLib.SharedSelectionGroup();
            pSelection.Group.CopyData(selection.Group);

            // The target list is guaranteed to be non-null after this call, even if the source has
            // no resources.
            if (pSelection.Resources == null)
                pSelection.Resources = new List<SharedLib.SharedSelectionResource>();
            // Existing target entries are kept, and one new SharedSelectionResource is appended
            // for each source item. Copying a selection with three resources twice into the same
            // target leaves six entries.
            if (selection.Resources != null)
            {
                foreach (var item in selection.Resources)
                {
                    SharedLib.SharedSelectionResource t = new SharedLib.SharedSelectionResource();
                    t.CopyData(item);
                    pSelection.Resources.Add(t);
                }
            }
        }
    }

    /// <summary>
    /// Copies the identity, name and sort order of a selection group.
    /// SharedSelectionGroupExtension.CopyData runs it for each selection copy.
    /// </summary>
    internal static class SharedSelectionGroupExtension
    {
        /// <summary>
        /// Assigns three flat fields and creates no child objects. A null group leaves the receiver
        /// unchanged.
        /// </summary>
        internal static void CopyData(this SharedLib.SharedSelectionGroup pGroup, Entities.SelectionGroup group)
        {
            if (group == null)
                return;

            pGroup.Id = group.Id;
            pGroup.Name = group.Name;
            pGroup.SortOrder = group.SortOrder;
        }
    }

    /// <summary>
    /// Copies one selection resource. SharedSelectionExtension calls this on a freshly created
    /// target for each source resource.
    /// </summary>
    internal static class SharedSelectionResourceExtension
    {
        /// <summary>
        /// Copies every field directly, including the resource type ID and name pair, the owning
        /// SelectionId and FileId. No validation or lookups happen here.
        /// </summary>
        internal static void CopyData(this SharedLib.SharedSelectionResource pResource, Entities.SelectionResource resource)
        {
            if (resource == null)
                return;

            pResource.Id = resource.Id;
            pResource.ResourceTypeId = resource.ResourceTypeId;
            pResource.ResourceTypeName = resource.ResourceTypeName;
            pResource.Title = resource.Title;
            pResource.Source = resource.Source;
            pResource.Priority = resource.Priority;
            pResource.SelectionId = resource.SelectionId;
            pResource.FileId = resource.FileId;
        }
    }

    /// <summary>
    /// Copies a structural option and the selections attached to it. Each selection in turn copies
    /// its group and resources, so one call walks three levels deep.
    /// </summary>
    internal static class SharedStructuralOptionExtension
    {
        /// <summary>
        /// Flat fields are assigned first, and OptionSelections is handled last. A null structural
        /// source skips all of it.
        /// </summary>
        internal static void CopyData(this SharedLib.SharedStructuralOption pStructural, Entities.StructuralOption structural)
        {
            if (structural == null)
                return;

            pStructural.Id = structural.Id;
            pStructural.Number = structural.Number;
            pStructural.Name = structural.Name;
            pStructural.Description = structural.Description;
            pStructural.Salesdescription = structural.Salesdescription;
            pStructural.Elevation = structural.Elevation;
            pStructural.AllowMultiples = structural.AllowMultiples;
            pStructural.IsGlobalOption = structural.IsGlobalOption;
            pStructural.Cost = structural.Cost;
            pStructural.GroupId = structural.GroupId;
            pStructural.GroupName = structural.GroupName;
            pStructural.OptionTypeId = structural.OptionTypeId;
            pStructural.OptionTypeName = structural.OptionTypeName;
            pStructural.OptionRoomId = structural.OptionRoomId;
            pStructural.OptionRoomName = structural.OptionRoomName;

            // As with selection resources, the list is created only when missing and is appended
            // to rather than cleared. Each source selection becomes a new SharedSelection filled
            // through SharedSelectionExtension.CopyData.
            if (pStructural.OptionSelections == null)
                pStructural.OptionSelections = new List<SharedLib.SharedSelection>();
            if (structural.OptionSelections != null)
            {
                foreach (var item in structural.OptionSelections)
                {
                    SharedLib.SharedSelection t = new SharedLib.SharedSelection();
                    t.CopyData(item);
                    pStructural.OptionSelections.Add(t);
                }
            }
        }
    }

    /// <summary>
    /// Copies a structural option as it applies to one house: the option, the house, and
    /// house-specific values such as square footage, elevation, cost and image paths.
    /// </summary>
    internal static class SharedStructuralHouseOptionExtension
    {
        /// <summary>
        /// Nested objects are copied before the flat fields. Because each part copies
        /// independently, a null StructuralOption or House in the source still leaves an empty
        /// target child in place.
        /// </summary>
        internal static void CopyData(this SharedLib.SharedStructuralHouseOption pStructural, Entities.StructuralHouseOption structural)
        {
            if (structural == null)
                return;

            // The nested option copy also appends option selections, so repeated calls on the same
            // target grow StructuralOption.OptionSelections.
            if (pStructural.StructuralOption == null)
                pStructural.StructuralOption = new SharedLib.SharedStructuralOption();
            pStructural.StructuralOption.CopyData(structural.StructuralOption);

            if (pStructural.House == null)
                pStructural.House = new SharedLib.SharedHouse();
            pStructural.House.CopyData(structural.House);

            // These assignments do not depend on the nested copies above. Their order relative to
            // those copies does not affect the result.
            pStructural.StructuralHouseOptionId = structural.StructuralHouseOptionId;
            pStructural.SquareFootage = structural.SquareFootage;
            pStructural.DefaultElevation = structural.DefaultElevation;
            pStructural.Active = structural.Active;
            pStructural.ImageFilename = structural.ImageFilename;
            pStructural.ImageAbsolutePath = structural.ImageAbsolutePath;
            pStructural.ImageDirectory = structural.ImageDirectory;
            pStructural.Cost = structural.Cost;
            pStructural.Message = structural.Message;
        }
    }

    /// <summary>
    /// Copies a Job entity into a SharedJob, including every related object the job carries.
    /// </summary>
    internal static class SharedJobExtension
    {
        /// <summary>
        /// Scalar job fields come first, then eight nested objects are copied, then Message. A null
        /// job leaves the receiver unchanged.
        /// </summary>
        internal static void CopyData(this SharedLib.SharedJob SharedJob, Entities.Job job)
        {
            if (job == null)
                return;

            SharedJob.Id = job.Id;
            SharedJob.Number = job.Number;
            SharedJob.Customer = job.Customer;
            SharedJob.LotId = job.LotId;
            SharedJob.HouseId = job.HouseId;
            SharedJob.CommunityId = job.CommunityId;
            SharedJob.ElevationId = job.ElevationId;
            SharedJob.AdditionalOptions = job.AdditionalOptions;
            SharedJob.UserId = job.UserId;
            SharedJob.Status = job.Status;
            SharedJob.Reversed = job.Reversed;
            SharedJob.StartDate = job.StartDate;
            SharedJob.CompletionDate = job.CompletionDate;
            // fp0, fp1 and fp2 are copied as they stand, with no conversion.
            SharedJob.fp0 = job.fp0;
            SharedJob.fp1 = job.fp1;
            SharedJob.fp2 = job.fp2;
            SharedJob.SalesId = job.SalesId;
            SharedJob.Price = job.Price;
            SharedJob.ImageOrig = job.ImageOrig;
            SharedJob.ImageThumb = job.ImageThumb;
            SharedJob.EstimateType = job.EstimateType;
            SharedJob.IsClosed = job.IsClosed;

            // Each nested block follows the same pattern: create the target child if it is null,
            // then copy into it. After a non-null job is copied, every one of these eight children
            // is non-null even when the matching source member is null.
            if (SharedJob.House == null)
                SharedJob.House = new SharedLib.SharedHouse();
            // The house copy also creates and fills House.Series. A job therefore yields two
            // series objects: House.Series and the job-level Series below.
            SharedJob.House.CopyData(job.House);

            if (SharedJob.Community == null)
                SharedJob.Community = new SharedLib.SharedCommunity();
            SharedJob.Community.CopyData(job.Community);

            if (SharedJob.Lot == null)
                SharedJob.Lot = new SharedLib.SharedLot();
            SharedJob.Lot.CopyData(job.Lot);

            if (SharedJob.StartsLocation == null)
                SharedJob.StartsLocation = new SharedLib.SharedStartLocation();
            SharedJob.StartsLocation.CopyData(job.StartsLocation);

            if (SharedJob.Series == null)
                SharedJob.Series = new SharedLib.SharedSeries();
            SharedJob.Series.CopyData(job.Series);

            // SharedUserAccount.CopyData is another CopyData overload for that type pair. It is
            // called the same way as the other nested copies.
            if (SharedJob.UserAccount == null)
                SharedJob.UserAccount = new SharedLib.SharedUserAccount();
            SharedJob.UserAccount.CopyData(job.UserAccount);

            if (SharedJob.Profile == null)
                SharedJob.Profile = new SharedLib.SharedUserProfile();
            SharedJob.Profile.CopyData(job.Profile);

            if (SharedJob.StatusCategory == null)
                SharedJob.StatusCategory = new SharedLib.SharedStatusCategory();
            SharedJob.StatusCategory.CopyData(job.StatusCategory);

            // Message is assigned after the nested copies. None of those copies reads or writes
            // it.
            SharedJob.Message = job.Message;
        }
    }

    /// <summary>
    /// Copies a lot's identity, pricing, size, address, coordinates, status and icon fields in one
    /// flat pass. It creates no nested objects.
    /// </summary>
    internal static class SharedLotExtension
    {
        internal static void CopyData(this SharedLib.SharedLot pLot, Entities.Lot lot)
        {
            // A null lot leaves the receiver unchanged. Otherwise every listed field is
            // overwritten, including ones whose source value may be null.
            if (lot == null)
                return;

            pLot.AllowablePlans = lot.AllowablePlans;
            pLot.LotID = lot.LotID;
            pLot.LotNum = lot.LotNum;
            pLot.CommunityId = lot.CommunityId;
            pLot.CommunityPhaseId = lot.CommunityPhaseId;
            pLot.CommunityStatusCategoryId = lot.CommunityStatusCategoryId;
            pLot.LotCost = lot.LotCost;
            pLot.LotPremium = lot.LotPremium;
            pLot.LotMarkup = lot.LotMarkup;
            pLot.LotTotal = lot.LotTotal;
            pLot.LotAcre = lot.LotAcre;
            pLot.LotWidth = lot.LotWidth;
            pLot.LotDepth = lot.LotDepth;
            pLot.LotAddress = lot.LotAddress;
            pLot.LotCity = lot.LotCity;
            pLot.LotState = lot.LotState;
            pLot.LotZip = lot.LotZip;
            pLot.Lotlat = lot.Lotlat;
            pLot.LotLong = lot.LotLong;
            pLot.LotStatusSystem_Id = lot.LotStatusSystem_Id;
            pLot.LotStatusCategories_Id = lot.LotStatusCategories_Id;
            pLot.LotIcons_Id = lot.LotIcons_Id;
            pLot.LotStatusSales_Name = lot.LotStatusSales_Name;
            pLot.LotStatusSystem_Name = lot.LotStatusSystem_Name;
            pLot.LotIconSets_Id = lot.LotIconSets_Id;
            pLot.LotIcons_File = lot.LotIcons_File;
            pLot.IsSelectable = lot.IsSelectable;
        }
    }

    /// <summary>
    /// Copies the Id, Name and Order of a status category. SharedJobExtension.CopyData calls it for
    /// the job's StatusCategory.
    /// </summary>
    internal static class SharedStatusCategoryExtension
    {
        internal static void CopyData(this SharedLib.SharedStatusCategory pStatusCategory, Entities.StatusCategory statusCategory)
        {
            if (statusCategory == null)
                return;

            pStatusCategory.Id = statusCategory.Id;
            pStatusCategory.Name = statusCategory.Name;
            pStatusCategory.Order = statusCategory.Order;
        }
    }

    /// <summary>
    /// Copies a series' ID, title, code and description. It is reached both from a job directly and
    /// from each house copy.
    /// </summary>
    internal static class SharedSeriesExtension
    {
        internal static void CopyData(this SharedLib.SharedSeries pSeries, Entities.Series series)
        {
            if (series == null)
                return;

            pSeries.SeriesId = series.SeriesId;
            pSeries.Title = series.Title;
            pSeries.Code = series.Code;
            pSeries.Description = series.Description;
        }
    }

    /// <summary>
    /// Copies a House entity, its Series included, into a SharedHouse.
    /// </summary>
    internal static class SharedHouseExtension
    {
        /// <summary>
        /// A null house leaves the receiver unchanged. Otherwise Series is created if needed and
        /// filled before the flat fields are assigned.
        /// </summary>
        internal static void CopyData(this SharedLib.SharedHouse SharedHouse, Entities.House house)
        {
            if (house == null)
                return;

            // Options here is a property of the house assigned directly below. It is separate from
            // the structural option copies in this file.
            if (SharedHouse.Series == null)
                SharedHouse.Series = new SharedLib.SharedSeries();
            SharedHouse.Series.CopyData(house.Series);

            SharedHouse.FloorPlanner = house.FloorPlanner;
            SharedHouse.ExteriorDesigner = house.ExteriorDesigner;
            SharedHouse.InteriorDesigner = house.InteriorDesigner;
            SharedHouse.MediaCenter = house.MediaCenter;
            SharedHouse.Options = house.Options;
            SharedHouse.HouseId = house.HouseId;
            SharedHouse.Name = house.Name;
            SharedHouse.SalesName = house.SalesName;
            SharedHouse.PlanNo = house.PlanNo;
            SharedHouse.BasePrice = house.BasePrice;
            SharedHouse.BasementSQF = house.BasementSQF;
            SharedHouse.FirstSQF = house.FirstSQF;
            SharedHouse.SecondSQF = house.SecondSQF;
            SharedHouse.GarageSQF = house.GarageSQF;
            SharedHouse.HeatedSQF = house.HeatedSQF;
            SharedHouse.TotalSQF = house.TotalSQF;
            SharedHouse.Description = house.Description;
            SharedHouse.Stories = house.Stories;
            SharedHouse.Bedrooms = house.Bedrooms;
            SharedHouse.Bathrooms = house.Bathrooms;
            SharedHouse.Garage = house.Garage;
            SharedHouse.HomeStyle = house.HomeStyle;
            SharedHouse.PicFile = house.PicFile;
            SharedHouse.PicFile2 = house.PicFile2;
            SharedHouse.ImgBasement = house.ImgBasement;
            SharedHouse.ImgFirstFloor = house.ImgFirstFloor;
            SharedHouse.ImgSecondFloor = house.ImgSecondFloor;
        }
    }

    /// <summary>
    /// Copies community identity, location, school district, descriptive text, map coordinates and
    /// status fields in one flat pass.
    /// </summary>
    internal static class SharedCommunityExtension
    {
        internal static void CopyData(this SharedLib.SharedCommunity pCommunity, Entities.Community community)
        {
            if (community == null)
                return;

            pCommunity.CommunityID = community.CommunityID;
            pCommunity.DivisionId = community.DivisionId;
            pCommunity.CommunityName = community.CommunityName;
            pCommunity.CommunityCode = community.CommunityCode;
            pCommunity.CommunityCity = community.CommunityCity;
            pCommunity.CommunityCityLink = community.CommunityCityLink;
            pCommunity.CommunityTownship = community.CommunityTownship;
            pCommunity.CommunityCounty = community.CommunityCounty;
            pCommunity.CommunityState = community.CommunityState;
            pCommunity.CommunityZip = community.CommunityZip;
            pCommunity.CommunitySchoolDistrict = community.CommunitySchoolDistrict;
            pCommunity.CommunitySchoolDistrictLink = community.CommunitySchoolDistrictLink;
            pCommunity.CommunityComments = community.CommunityComments;
            pCommunity.CommunityInfo = community.CommunityInfo;
            pCommunity.CommunityDrivingDirections = community.CommunityDrivingDirections;
            pCommunity.CommunityPicfile = community.CommunityPicfile;
            pCommunity.CommunityPlanner = community.CommunityPlanner;
            pCommunity.CommunityGLat = community.CommunityGLat;
            pCommunity.CommunityGLng = community.CommunityGLng;
            pCommunity.CommunitySitemapFile = community.CommunitySitemapFile;
            pCommunity.CommunityStatusID = community.CommunityStatusID;
            pCommunity.CommunityStatus = community.CommunityStatus;
            pCommunity.CommunitySlug = community.CommunitySlug;
        }
    }

    /// <summary>
    /// Copies a permission's name and descriptions. A null permission leaves the receiver
    /// unchanged.
    /// </summary>
    internal static class SharedPermissionsExtension
    {
        internal static void CopyData(this SharedLib.SharedPermission pPermission, Entities.Permission permission)
        {
            if (permission == null)
                return;

            pPermission.PermissionName = permission.PermissionName;
            pPermission.PermissionsDescriptions = permission.PermissionsDescriptions;
        }
    }

    /// <summary>
    /// Copies a start location together with the ID, name, path and email of its parent location.
    /// Both levels are stored as flat fields on the one target, not as a nested object.
    /// </summary>
    internal static class SharedStartsLocationExtension
    {
        internal static void CopyData(this SharedLib.SharedStartLocation pStart, Entities.StartLocation start)
        {
            if (start == null)
                return;

            pStart.LocationId = start.LocationId;
            pStart.LocationName = start.LocationName;
            pStart.LocationPath = start.LocationPath;
            pStart.LocationEmail = start.LocationEmail;
            pStart.ParentLocationId = start.ParentLocationId;
            pStart.ParentLocationName = start.ParentLocationName;
            pStart.ParentLocationPath = start.ParentLocationPath;
            pStart.ParentLocationEmail = start.ParentLocationEmail;
        }
    }

    /// <summary>
    /// Holds both copy directions for comparison group options. The overload is chosen by which
    /// argument is the receiver: an entity receiver takes a shared source, and a shared receiver
    /// takes an entity source.
    /// </summary>
    internal static class SharedComparisonGroupOptionExtension
    {
        /// <summary>
        /// Shared-to-entity direction, which the entity-side comparison group copy uses for each
        /// option. A null shared source leaves the entity unchanged.
        /// </summary>
        internal static void CopyData(this Entities.ComparisonGroupOption groupOption, SharedLib.SharedComparisonGroupOption pGroupOption)
        {
            if (pGroupOption == null)
                return;

            groupOption.Id = pGroupOption.Id;
            groupOption.Code = pGroupOption.Code;
            groupOption.Condition = pGroupOption.Condition;
            groupOption.Group = pGroupOption.Group;
        }

        /// <summary>
        /// Entity-to-shared direction, which the shared-side comparison group copy uses for each
        /// option. It copies the same four fields in the same order.
        /// </summary>
        internal static void CopyData(this SharedLib.SharedComparisonGroupOption pGroupOption, Entities.ComparisonGroupOption groupOption)
        {
            if (groupOption == null)
                return;

            pGroupOption.Id = groupOption.Id;
            pGroupOption.Code = groupOption.Code;
            pGroupOption.Condition = groupOption.Condition;
            pGroupOption.Group = groupOption.Group;
        }
    }

    /// <summary>
    /// Copies comparison groups in both directions. Each copies five flat fields and then rebuilds
    /// the option list with the matching option overload.
    /// </summary>
    internal static class SharedComparisonGroupExtension
    {
        /// <summary>
        /// Shared-to-entity direction. A null shared source leaves the entity unchanged.
        /// </summary>
        internal static void CopyData(this Entities.ComparisonGroup comparisonGroup, SharedLib.SharedComparisonGroup SharedComparisonGroup)
        {
            if (SharedComparisonGroup == null)
                return;

            comparisonGroup.ImportComparisonGroups_CompareTo = SharedComparisonGroup.ImportComparisonGroups_CompareTo;
            comparisonGroup.ImportComparisonGroups_Id = SharedComparisonGroup.ImportComparisonGroups_Id;
            comparisonGroup.ImportComparisonGroups_Condition = SharedComparisonGroup.ImportComparisonGroups_Condition;
            comparisonGroup.Houses_Id = SharedComparisonGroup.Houses_Id;
            comparisonGroup.Options_Id = SharedComparisonGroup.Options_Id;

            // This empty list matters only when the source has no options. It ensures the entity's
            // Options is non-null after the call.
            if (comparisonGroup.Options == null)
                comparisonGroup.Options = new List<Entities.ComparisonGroupOption>();
            if (SharedComparisonGroup.Options != null)
            {
                // When source options exist, the entity's list is replaced, not appended to. Two
                // calls with four source options leave four entries. Each element is a new entity
                // filled through the shared-to-entity option overload.
                comparisonGroup.Options = SharedComparisonGroup.Options.Select(x =>
                {
                    var comparisongroupOption = new Entities.ComparisonGroupOption();
                    comparisongroupOption.CopyData(x);
                    return comparisongroupOption;
                }).ToList();
            }
        }

        /// <summary>
        /// Entity-to-shared direction, mirroring the method above field for field.
        /// </summary>
        internal static void CopyData(this SharedLib.SharedComparisonGroup SharedComparisonGroup, Entities.ComparisonGroup comparisonGroup)
        {
            if (comparisonGroup == null)
                return;

            SharedComparisonGroup.ImportComparisonGroups_CompareTo = comparisonGroup.ImportComparisonGroups_CompareTo;
            SharedComparisonGroup.ImportComparisonGroups_Id = comparisonGroup.ImportComparisonGroups_Id;
            SharedComparisonGroup.ImportComparisonGroups_Condition = comparisonGroup.ImportComparisonGroups_Condition;
            SharedComparisonGroup.Houses_Id = comparisonGroup.Houses_Id;
            SharedComparisonGroup.Options_Id = comparisonGroup.Options_Id;

            // As above, an empty list is created only for the case where the entity has no
            // options. Otherwise it is replaced by a freshly built list.
            if (SharedComparisonGroup.Options == null)
                SharedComparisonGroup.Options = new List<SharedLib.SharedComparisonGroupOption>();
            if (comparisonGroup.Options != null)
            {
                SharedComparisonGroup.Options = comparisonGroup.Options.Select(x =>
                {
                    var comparisongroupOption = new SharedLib.SharedComparisonGroupOption();
                    comparisongroupOption.CopyData(x);
                    return comparisongroupOption;
                }).ToList();
            }
        }
    }

    /// <summary>
    /// Copies BIM import products in both directions, covering flat product fields, the Config and
    /// Option children, and the Parameters and ElementIds lists.
    /// </summary>
    internal static class SharedBIMImportProductExtension
    {
        /// <summary>
        /// Entity-to-shared direction. A null entity source leaves the shared receiver unchanged.
        /// </summary>
        internal static void CopyData(this SharedLib.SharedBIMImportProduct pImportProduct, Entities.BIMImportProduct importProduct)
        {
            if (importProduct == null)
                return;

            pImportProduct.Name = importProduct.Name;
            pImportProduct.Description = importProduct.Description;
            pImportProduct.Level = importProduct.Level;
            pImportProduct.SKU = importProduct.SKU;
            pImportProduct.Unit = importProduct.Unit;
            pImportProduct.Quantity = importProduct.Quantity;
            pImportProduct.Use = importProduct.Use;
            pImportProduct.Phase = importProduct.Phase;
            pImportProduct.Style = importProduct.Style;
            pImportProduct.Manufacturer = importProduct.Manufacturer;

            // Config and Option follow the create-then-copy pattern. They rely on CopyData
            // overloads for SharedBIMImportConfig and SharedBIMImportOption with entity sources.
            if (pImportProduct.Config == null)
                pImportProduct.Config = new SharedLib.SharedBIMImportConfig();
            pImportProduct.Config.CopyData(importProduct.Config);

            if (pImportProduct.Option == null)
                pImportProduct.Option = new SharedLib.SharedBIMImportOption();
            pImportProduct.Option.CopyData(importProduct.Option);

            // Parameters is created only if missing, then replaced by a new list when the source
            // has parameters. Existing target entries are not kept in that case.
            if (pImportProduct.Parameters == null)
                pImportProduct.Parameters = new List<SharedLib.SharedBIMImportParameter>();
            if (importProduct.Parameters != null)
            {
                // Each source parameter becomes a new SharedBIMImportParameter filled by that
                // type's CopyData overload. Order follows the source list.
                pImportProduct.Parameters = importProduct.Parameters.Select(parameters =>
                {
                    var pParameters = new SharedLib.SharedBIMImportParameter();
                    pParameters.CopyData(parameters);
                    return pParameters;
                }).ToList();
            }

            // ElementIds uses the same replace-not-append rule as Parameters. After the call the
            // list holds exactly one entry per source element ID.
            if (pImportProduct.ElementIds == null)
                pImportProduct.ElementIds = new List<SharedLib.SharedBIMImportProductElementIds>();
            if (importProduct.ElementIds != null)
            {
                pImportProduct.ElementIds = importProduct.ElementIds.Select(elementIds =>
                {
                    var pElementIds = new SharedLib.SharedBIMImportProductElementIds();
                    pElementIds.CopyData(elementIds);
                    return pElementIds;
                }).ToList();
            }
        }

        /// <summary>
        /// Shared-to-entity direction, mirroring the method above: the same flat fields, the same
        /// children and the same list handling.
        /// </summary>
        internal static void CopyData(this Entities.BIMImportProduct importProduct, SharedLib.SharedBIMImportProduct pImportProduct)
        {
            if (pImportProduct == null)
                return;

            importProduct.Name = pImportProduct.Name;
            importProduct.Description = pImportProduct.Description;
            importProduct.Level = pImportProduct.Level;
            importProduct.SKU = pImportProduct.SKU;
            importProduct.Unit = pImportProduct.Unit;
            importProduct.Quantity = pImportProduct.Quantity;
            importProduct.Use = pImportProduct.Use;
            importProduct.Phase = pImportProduct.Phase;
            importProduct.Style = pImportProduct.Style;
            importProduct.Manufacturer = pImportProduct.Manufacturer;

            // These use the CopyData overloads whose receivers are the entity Config and Option
            // types and whose sources are the shared ones.
            if (importProduct.Config == null)
                importProduct.Config = new Entities.BIMImportConfig();
            importProduct.Config.CopyData(pImportProduct.Config);

            if (importProduct.Option == null)
                importProduct.Option = new Entities.BIMImportOption();
            importProduct.Option.CopyData(pImportProduct.Option);

            // Created only for the case where the shared product has no parameters. It ensures
            // Parameters on the entity is never left null.
            if (importProduct.Parameters == null)
                importProduct.Parameters = new List<Entities.BIMImportParameter>();
            if (pImportProduct.Parameters != null)
            {
                importProduct.Parameters = pImportProduct.Parameters.Select(pParameters =>
                {
                    var parameters = new Entities.BIMImportParameter();
                    parameters.CopyData(pParameters);
                    return parameters;
                }).ToList();
            }

            // Element IDs are rebuilt as new entity objects, one per shared item, replacing
            // whatever list the entity held before.
            if (importProduct.ElementIds == null)
                importProduct.ElementIds = new List<Entities.BIMImportProductElementIds>();
            if (pImportProduct.ElementIds != null)
            {
                importProduct.ElementIds = pImportProduct.ElementIds.Select(pElementIds =>
                {
                    var elementIds = new Entities.BIMImportProductElementIds();
                    elementIds.CopyData(pElementIds);
                    return elementIds;
                }).ToList();
            }
        }
    }

    /// <summary>
    /// Copies a user profile's name, phone and address fields, plus the co-buyer's name parts.
    /// </summary>
    internal static class SharedProfileExtension
    {
        /// <summary>
        /// A flat copy that creates no child objects. SharedJobExtension.CopyData reaches it for
        /// the job's Profile.
        /// </summary>
        internal static void CopyData(this SharedLib.SharedUserProfile pUserProfile, Entities.UserProfile userProfile)
        {
            if (userProfile == null)
                return;

            pUserProfile.FirstName = userProfile.FirstName;
            pUserProfile.LastName = userProfile.LastName;
            pUserProfile.Phone = userProfile.Phone;
            pUserProfile.Ext = userProfile.Ext;
            pUserProfile.Cell = userProfile.Cell;
            pUserProfile.Fax = userProfile.Fax;
            pUserProfile.Address1 = userProfile.Address1;
            pUserProfile.Address2 = userProfile.Address2;
            pUserProfile.City = userProfile.City;
            pUserProfile.State = userProfile.State;
            pUserProfile.Zip = userProfile.Zip;
            pUserProfile.Prefix = userProfile.Prefix;
            pUserProfile.Suffix = userProfile.Suffix;
            pUserProfile.CobuyerFirstName = userProfile.CobuyerFirstName;
            pUserProfile.CobuyerLastName = userProfile.CobuyerLastName;
            pUserProfile.CobuyerPrefix = userProfile.CobuyerPrefix;
            pUserProfile.CobuyerSuffix = userProfile.CobuyerSuffix;
        }
    }
}
