/*
 * Undoes a solve-in-place pass on a Revit document and runs the detail purge and detail collection
 * steps. ReverseSolveInPlace reads the stored group records from the project information element
 * and hands them to GetAllGroups, which splits them into original groups and generated copies.
 * Inside one transaction it then deletes the copies, ungroups the originals and deletes their
 * types, clears halftone overrides in the solve views, restores the saved active workset and
 * removes the stored entity. SolvePurgeDetails and SolveCollectDetails work through
 * DetailSettingTools against a destination project, which is opened when a UIApplication is given
 * and synchronized and closed afterwards if it is not the source document.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using GarbeRen.Common.Logging;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.SolveInPlace;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;
using Operators = Microsoft.VisualBasic.CompilerServices.Operators;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit;

public sealed partial class SolveTools
{
    /// <summary>
    /// Failures anywhere in the try block are logged and shown in a dialog rather than rethrown, so
    /// the warning flags, option bar and IsSIP state below are reset after the try/catch even when
    /// the restore fails.
    /// </summary>
    public static void ReverseSolveInPlace(UIApplication uiapp, Document doc, string msg)
    {
        Logger.LogDebug($"{"SolveTools"}.{"ReverseSolveInPlace"}", null);
        try
        {
            string garbeRenXMLFilepath = GarbeRenDefaults.GetGarbeRenXML(doc);
            var garbeRenREVSchema = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema();

            List<Group> OGGroups = new List<Group>();
            var OGTargetGroup = new FilteredElementCollector(doc);
            OGTargetGroup.OfCategory(BuiltInCategory.OST_ProjectInformation);
            var OGTargetGroupElem = OGTargetGroup.ElementAtOrDefault(0);

            var Groups = new FilteredElementCollector(doc);
            var DetailGroups = new FilteredElementCollector(doc);
            var NotAttachedDetailGroups = new FilteredElementCollector(doc);

            // Model groups, attached detail groups and unattached detail groups are collected
            // separately; GetAllGroups merges them into one lookup by element id.
            Groups.OfCategory(BuiltInCategory.OST_IOSModelGroups);
            DetailGroups.OfCategory(BuiltInCategory.OST_IOSAttachedDetailGroups);
            NotAttachedDetailGroups.OfCategory(BuiltInCategory.OST_IOSDetailGroups);
            var OGTargetGroupCollector = new FilteredElementCollector(doc);
            OGTargetGroupCollector.OfCategory(BuiltInCategory.OST_ProjectInformation);
            var OGTargetGroupCollectorElem = OGTargetGroupCollector.ElementAtOrDefault(0);
            var OGTargetGroupCollectorElemDao = ElementDaoFactory.Create(OGTargetGroupCollectorElem);
            // The group records are stored on the first project information element; when no valid
            // entity exists under the current schema, the old schema is tried so documents saved
            // with the earlier layout can still be restored.
            var OGTargetGroupCollectorElemDaoEntity = OGTargetGroupCollectorElemDao.GetEntity(garbeRenREVSchema);
            if (!OGTargetGroupCollectorElemDaoEntity.IsValid())
            {
                var garbeRenREVSchemaOld = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old();
                OGTargetGroupCollectorElemDaoEntity = OGTargetGroupCollectorElemDao.GetEntity(garbeRenREVSchemaOld);
            }
            // This second read targets the same first project information element, so both entity
            // DAOs can carry the same records; GetAllGroups skips repeated group ids.
            var OGTargetGroupCollectorElem2 = OGTargetGroupCollector.ElementAtOrDefault(0);
            var OGTargetGroupCollectorElem2Dao = ElementDaoFactory.Create(OGTargetGroupCollectorElem2);
            var OGTargetGroupCollectorElem2Entity = OGTargetGroupCollectorElem2Dao.GetEntity(garbeRenREVSchema);
            if (!OGTargetGroupCollectorElem2Entity.IsValid())
            {
                var garbeRenREVSchemaOld = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old();
                OGTargetGroupCollectorElem2Entity = OGTargetGroupCollectorElem2Dao.GetEntity(garbeRenREVSchemaOld);
            }


            List<Group> GroupsToBeDeleted = new List<Group>();
            // On return, GroupsToBeDeleted holds groups recorded with IsOriginal false and
            // OGGroups holds those recorded with IsOriginal true. If collection fails the
            // exception is rethrown here, and the outer catch handles it before any transaction is
            // opened.
            GetAllGroups(Groups, DetailGroups, NotAttachedDetailGroups, OGTargetGroupCollectorElemDaoEntity, OGTargetGroupCollectorElem2Entity, GroupsToBeDeleted, OGGroups, msg);

            // Detect suffix-anomaly groups (e.g. "OG A-2002 2", "OG B-1001 3") and add them to the delete list.
            if (OGGroups.Count != GroupsToBeDeleted.Count)
            {
                var previewSvc = new PreviewService();
                // Exact original type names are trimmed and compared case-insensitively; only the
                // model group collector is scanned for suffix variants.
                var ogExactNames = new HashSet<string>(OGGroups.Where(g => g?.GroupType != null && !string.IsNullOrWhiteSpace(g.GroupType.Name)).Select(g => g.GroupType.Name.Trim()), StringComparer.OrdinalIgnoreCase);
                var ogBaseNames = previewSvc.BuildOgBaseNames(OGGroups);
                GroupsToBeDeleted.AddRange(previewSvc.FindSuffixAnomalyGroups(ogExactNames, ogBaseNames, Groups));
            }

            // Dedupe by ElementId before any delete pass.
            GroupsToBeDeleted = GroupsToBeDeleted.GroupBy(x => x.Id).Select(y => y.First()).ToList();
            // Keeping one entry per element id means each original group is ungrouped only once.
            OGGroups = OGGroups.GroupBy(x => x.Id).Select(y => y.First()).ToList();

            // These flags are set before the transaction so warnings raised while deleting and
            // ungrouping are not surfaced; the last two are reset after the try/catch, while
            // RollBackFailures stays false.
            ExtApp.thisApp.RollBackFailures = false;
            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
            ExtApp.thisApp.IgnoreWarnings = true;

            // All phases run under this one transaction. If anything throws before t.Commit,
            // disposing the uncommitted transaction rolls back every sub-transaction inside it.
            using (Transaction t = new Transaction(doc, "Reverse Solve"))
            {
                t.Start();

                using (SubTransaction st = new SubTransaction(doc))
                {
                    st.Start();

                    // Generated copies are deleted in their own sub-transaction before any
                    // original group is ungrouped.
                    var idsToDelete = GroupsToBeDeleted.Select(g => g.Id).ToList();
                    DeleteElementsSafely(doc, idsToDelete);

                    st.Commit();
                }

                using (SubTransaction st = new SubTransaction(doc))
                {
                    st.Start();
                    // Type ids are gathered before ungrouping because UngroupMembers removes the
                    // group instance, after which its GroupType can no longer be read from it.
                    var groupTypesToDelete = new List<ElementId>();
                    foreach (Group g in OGGroups)
                    {
                        if (g == null || !g.IsValidObject)
                            continue;
                        if (g.GroupType != null && g.GroupType.IsValidObject)
                            groupTypesToDelete.Add(g.GroupType.Id);
                    }
                    foreach (Group g in OGGroups)
                    {
                        if (g == null || !g.IsValidObject)
                        {
                            Logger.LogWarning($"{"SolveTools"}.{"ReverseSolveInPlace"}: Skipping OG group — no longer valid in document.");
                            continue;
                        }
                        g.UngroupMembers();
                    }
                    // Each type is deleted in its own try block, so a type that cannot be deleted
                    // is logged and the remaining types are still processed.
                    foreach (ElementId typeId in groupTypesToDelete)
                    {
                        try
                        {
                            var origType = doc.GetElement(typeId);
                            if (origType != null && origType.IsValidObject)
                                doc.Delete(typeId);
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var typeEx = ex;
                            Logger.LogWarning($"{"SolveTools"}.{"ReverseSolveInPlace"}: Could not delete GroupType {typeId}. Error: {typeEx.Message}");
                            ProjectData.ClearProjectError();
                        }
                    }

                    var previewService = new PreviewService();
                    // Views recorded by PreviewService as locked get their dimensions referencing
                    // reference planes locked again, and the record is then cleared.
                    foreach (var viewId in previewService.GetLocked())
                        previewService.SetLockOnDimensionsReferencingRP(doc, viewId, true);
                    previewService.ClearLocked();

                    st.Commit();
                }

                var availViewsToChange = SettingTools.GetSolveViews(doc, true);
                foreach (var aView in availViewsToChange)
                {
                    var aViewFilter = new BoundingBoxXYZ();
                    // Elements whose bounding box lies inside or outside a 200-unit cube centred
                    // on the origin (±100 in each axis) both pass, so every bounded element in the
                    // view gets its halftone cleared.
                    var outline = new Outline(new XYZ(-100.0, -100.0, -100.0), new XYZ(100.0, 100.0, 100.0));
                    var boundingBoxIsInsideFilter = new BoundingBoxIsInsideFilter(outline);
                    // Only non-type elements in this view that pass either half of the OR filter
                    // are visited.
                    var aViewCollector = new FilteredElementCollector(doc, aView.View.Id);
                    aViewCollector.WhereElementIsNotElementType().WherePasses(new LogicalOrFilter(boundingBoxIsInsideFilter, new BoundingBoxIsInsideFilter(outline, true)));
                    foreach (var element in aViewCollector)
                    {
                        var ogs = aView.View.GetElementOverrides(element.Id);
                        // The existing overrides are copied and only the halftone flag is changed,
                        // so colour, pattern and other overrides set on the element are kept.
                        var ogs2 = new OverrideGraphicSettings(ogs);
                        ogs2.SetHalftone(false);
                        using (SubTransaction st = new SubTransaction(doc))
                        { st.Start(); aView.View.SetElementOverrides(element.Id, ogs2); st.Commit(); }
                    }
                }

                // In workshared documents, the active workset is set back to the id saved by
                // WorkSetSaves.
                if (doc.IsWorkshared)
                {
                    var wt = doc.GetWorksetTable();
                    var activeWorksetId = wt.GetActiveWorksetId();
                    var originalActiveWorksetId = WorkSetSaves.GetSavedWorksetId();
                    wt.SetActiveWorksetId(originalActiveWorksetId);
                }

                using (SubTransaction st = new SubTransaction(doc))
                {
                    st.Start();
                    // The entity is deleted only under the current schema and only after the
                    // restore steps above succeed; an entity found only under the old schema is
                    // not touched here.
                    if (OGTargetGroupCollectorElemDao.GetEntity(garbeRenREVSchema).IsValid())
                    {
                        OGTargetGroupCollectorElemDao.DeleteEntity(garbeRenREVSchema);
                        Logger.LogDebug($"{"SolveTools"}.{"ReverseSolveInPlace"}: Schema cleared after successful restore.", null);
                    }
                    st.Commit();
                }

                t.Commit();
            }
        }
        catch (Exception ex)
        {
            // The VB ProjectData calls set and clear the runtime error state around the handler;
            // the exception is not rethrown.
            ProjectData.SetProjectError(ex);
            var ex2 = ex;
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("reversing solve");
            Logger.LogError("ReverseSolveInPlace", ex2);
            ProjectData.ClearProjectError();
        }

        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
        ExtApp.thisApp.IgnoreWarnings = false;
        var showRestoreModelBarCommand = new ShowRestoreModelBarCommand();
        showRestoreModelBarCommand.HideOptBar();
        // Clearing IsSIP and hiding the restore bar mark the document as no longer being in a
        // solve-in-place state.
        GarbeRenAvailable.IsSIP = false;
    }

    /// <summary>
    /// Builds a lookup of valid groups keyed by element id value, then walks the "Groups" list of
    /// sub-entities in each valid entity DAO. Each record supplies GroupID, GroupName and
    /// IsOriginal, and the matching document group is appended to OGGroups or groupsToBeDeleted.
    /// Records whose id has no group in the document are logged and skipped. A failure while
    /// reading a single record is logged as a warning, while any other failure is logged and
    /// rethrown.
    /// </summary>
    public static void GetAllGroups(FilteredElementCollector groupFilt, FilteredElementCollector detailGroupFilt, FilteredElementCollector notAttachedDetailGroupFilt, IEntityDao groupEnt, IEntityDao detailGroupEnt, List<Group> groupsToBeDeleted, List<Group> OGGroups, string msg)
    {
        Logger.LogDebug($"{"SolveTools"}.{"GetAllGroups"}", null);
        var lookupById = new Dictionary<long, Group>();

        foreach (var element in groupFilt)
        {
            if (!(element is Group grp) || !grp.IsValidObject)
                continue;
            lookupById[grp.Id.Value] = grp;
        }
        // Detail groups are added only when their id is not already present, so an entry from the
        // model group collector wins for a shared id.
        foreach (var element in detailGroupFilt)
        {
            if (!(element is Group grp) || !grp.IsValidObject)
                continue;
            if (!lookupById.ContainsKey(grp.Id.Value))
                lookupById[grp.Id.Value] = grp;
        }
        foreach (var element in notAttachedDetailGroupFilt)
        {
            if (!(element is Group grp) || !grp.IsValidObject)
                continue;
            if (!lookupById.ContainsKey(grp.Id.Value))
                lookupById[grp.Id.Value] = grp;
        }

        try
        {
            var seenIds = new HashSet<long>();
            foreach (var entityDao in new IEntityDao[] { groupEnt, detailGroupEnt })
            {
                // An entity that was not found under either schema is skipped rather than read.
                if (!entityDao.IsValid())
                    continue;
                foreach (var entity in entityDao.Get<IList<Entity>>("Groups"))
                {
                    try
                    {
                        var childEntity = EntityDao.EntityDaoFactory.CreateFromEntity(entity);
                        long groupId = SettingTools.GetFieldValueRelatedToElementId(childEntity, "GroupID");

                        // HashSet.Add returns false for an id already handled, so a record present
                        // in both DAOs, or twice in one list, is classified only once.
                        if (!seenIds.Add(groupId))
                            continue;

                        string name = childEntity.Get<string>("GroupName");
                        bool isOriginal = childEntity.Get<bool>("IsOriginal");

                        if (!lookupById.TryGetValue(groupId, out Group element))
                        {
                            Logger.LogWarning($"{"SolveTools"}.{"GetAllGroups"}: Group ID={groupId} Name='{name}' IsOriginal={isOriginal} not found in document — skipping.");
                            continue;
                        }

                        // For example, a record with GroupID 4512 and IsOriginal true adds group
                        // 4512 to OGGroups, while the same record with IsOriginal false adds it to
                        // the delete list.
                        if (isOriginal)
                            OGGroups.Add(element);
                        else
                            groupsToBeDeleted.Add(element);
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        var ex2 = ex;
                        Logger.LogWarning(ex2);
                        ProjectData.ClearProjectError();
                    }
                }
            }
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            var ex2 = ex;
            msg = "Unable to collect all groups. If a new group was added outside of what GarbeRen created this will result in failure. Please retry without adding a new group(s).";
            Logger.LogError("GetAllGroups", ex2);
            ProjectData.ClearProjectError();
            // Rethrowing passes the failure to ReverseSolveInPlace, which logs it and shows the
            // error dialog.
            throw;
        }
    }

    /// <summary>
    /// Does nothing unless the detail settings ask to remove unassigned detail bubbles and
    /// GetDetailBubbles called with true returns at least one item. Bubble information is updated
    /// from the viewports found on the destination project's detail sheets, unused bubbles are
    /// removed from the source, and the review model removes selected elements when any bubbles or
    /// viewports exist.
    /// </summary>
    private static void SolvePurgeDetails(Document sourceDoc, string lspecfile, UIApplication? uiApp = null)
    {
        Logger.LogDebug($"{"SolveTools"}.{"SolvePurgeDetails"}", null);
        var detailSettingsViewModel = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecfile, null, false);
        if (!detailSettingsViewModel.RemoveAllUnassignedDetailsDetailBubbles)
            return;

        if (!DetailSettingTools.GetDetailBubbles(sourceDoc, true).Any())
            return;

        var detailBubbles = DetailSettingTools.GetDetailBubbles(sourceDoc, false);
        var destDoc = sourceDoc;
        // Without a UIApplication the source document also serves as the destination.
        if (uiApp != null)
        {
            destDoc = DetailSettingTools.OpenDestinationProject(uiApp, lspecfile, detailSettingsViewModel);
            if (destDoc == null)
            {
                Logger.LogWarning($"{"SolveTools"}.{"SolvePurgeDetails"}: OpenDestinationProject returned Nothing");
                // A missing destination is recorded as a failed run with a message when the status
                // object exists.
                if (ExtApp.thisApp?.sl != null)
                {
                    ExtApp.thisApp.sl.Failed = true;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Error purging details: Failed to open destination project."));
                }
                return;
            }
        }
        var existingDetailSheets = DetailSettingTools.GetExistingDetailSheets(destDoc, detailSettingsViewModel);
        var viewPortsInSheets = DetailSettingTools.GetViewPortsInSheets(destDoc, existingDetailSheets, null);
        DetailSettingTools.UpdateDetailBubblesInformation(sourceDoc, detailBubbles, viewPortsInSheets);
        DetailSettingTools.RemoveUnusedDetailBubbles(sourceDoc);
        if (detailBubbles.Any() || viewPortsInSheets.Any())
        {
            var reviewDetailAssociations = new ReviewDetailAssociationsViewModel(sourceDoc, detailBubbles, viewPortsInSheets, destDoc);
            reviewDetailAssociations.RemoveSelElements(true);
        }
        // CompareString with textCompare false compares the paths exactly, so a destination whose
        // path differs even by case counts as a separate document. Such a document is synchronized
        // if workshared and closed, with Close(true) saving its changes.
        if (!(Operators.CompareString(destDoc.PathName, sourceDoc.PathName, false) == 0))
        {
            if (destDoc.IsWorkshared)
                SynchronizeWithCentral(destDoc);
            destDoc.Close(true);
        }
    }

    /// <summary>
    /// Records a failure and does nothing else when the selected reference project check fails or
    /// no template sheet is set. Otherwise it resolves the reference project through a Revit link
    /// and reads the detail bubbles, returning early when there are none. Details are imported and
    /// collected into the destination document, the detail sheets are added to the selected PDF
    /// output sets, and a separately opened destination is synchronized and closed.
    /// </summary>
    public static void SolveCollectDetails(Document doc, string lspecfile, Document sourceDocForRevitLink, UIApplication? uiapp = null)
    {
        Logger.LogDebug($"{"SolveTools"}.{"SolveCollectDetails"}", null);

        var detailsettings = DetailSettingTools.GetDetailSettingsViewModel(doc, lspecfile, sourceDocForRevitLink, true);
        if (!DetailSettingTools.IsSelReferenceProjectGood(doc, lspecfile, sourceDocForRevitLink) || detailsettings.SelTemplateSheet == null)
        {
            ExtApp.thisApp.sl.Failed = true;
            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Error collecing details : Please check Detail Settings."));
        }
        else
        {
            var masterProj = DetailSettingTools.GetSelReferenceProject(doc, lspecfile, sourceDocForRevitLink);
            // The linked reference project supplies the source document that details are imported
            // from.
            var detailSourcedoc = ProjectTools.GetDocumentFromRevitLink(doc, masterProj);
            var detailBubbles = DetailSettingTools.GetDetailBubbles(doc, false);
            if (!detailBubbles.Any())
                return;

            List<ViewDrafting>? importedViews = null;
            var lspecuidoc = new UIDocument(doc);
            var destDoc = doc;
            if (uiapp != null)
            {
                destDoc = DetailSettingTools.OpenDestinationProject(uiapp, lspecfile, detailsettings);
                if (destDoc == null)
                {
                    Logger.LogWarning($"{"SolveTools"}.{"SolveCollectDetails"}: OpenDestinationProject returned Nothing");
                    if (ExtApp.thisApp?.sl != null)
                    {
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Error collecting details: Failed to open destination project."));
                    }
                    return;
                }
            }
            // ImportDetails fills importedViews through the ref parameter; those views are closed
            // once any exist.
            DetailSettingTools.ImportDetails(destDoc, detailsettings, detailBubbles, detailSourcedoc, ref importedViews, true);
            if (importedViews.Any())
                DetailSettingTools.CloseViewAfterImporting(destDoc, importedViews);

            // CollectDetails reads the bubbles from doc and writes into destDoc, after which the
            // imported views are closed again.
            DetailSettingTools.CollectDetails(doc, destDoc, detailsettings, detailBubbles, true);
            DetailSettingTools.CloseViewAfterImporting(destDoc, importedViews);

            AddDetailSheetsToSelectedPDFOutputSets(destDoc, detailsettings, lspecfile, uiapp);
            // As in SolvePurgeDetails, only a destination opened separately from doc is
            // synchronized and closed with its changes saved.
            if (!(Operators.CompareString(destDoc.PathName, doc.PathName, false) == 0))
            {
                if (destDoc.IsWorkshared)
                    SynchronizeWithCentral(destDoc);
                destDoc.Close(true);
            }
        }
    }
}
