/*
 * Undoes a solve-in-place on a Revit document and runs the detail purge and detail collection
 * steps. ReverseSolveInPlace reads group tags stored in extensible storage on the project
 * information element. GetAllGroups sorts the tagged groups into originals and generated copies.
 * Inside one transaction, ReverseSolveInPlace then deletes the copies, ungroups the originals,
 * deletes their group types, restores dimension locks, clears halftone in the solve views, resets
 * the active workset and removes the stored entity. SolvePurgeDetails and SolveCollectDetails read
 * the detail settings and may open a separate destination project. They record failures on
 * ExtApp.thisApp.sl instead of throwing, then save and close that project when it is a different
 * file.
 */
using System;
using System.Linq;
using Autodesk.Revit.UI;
using System.Collections.Generic;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Common;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.SolveInPlace;
using GarbeRen.Revit.ViewModels;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.EntityDao;

namespace GarbeRen.Revit
{

    public sealed partial class SolveTools
    {

        /// <summary>
        /// Nothing is changed in the document until GetAllGroups has finished, so a failure while
        /// collecting groups leaves the model untouched. After the try/catch, the warning flags are
        /// reset, the bar is hidden and IsSIP is cleared whether the reverse succeeded or failed.
        /// </summary>
        public static void ReverseSolveInPlace(UIApplication uiapp, Document doc, string msg)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ReverseSolveInPlace)}");

            try
            {
                //initialization************************************************'

                var garbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);

                // Tags are read under the current schema first; if the project information element
                // has no valid entity for it, the old schema is tried instead.
                SchemaDto solveGroupSchema = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema();

                List<Group> groupsToBeDeleted = new List<Group>();
                //COLLECTING OG ELEMENTS************************************************

                var singleElement = new FilteredElementCollector(doc)
                    .OfCategory(BuiltInCategory.OST_ProjectInformation)
                    .ToElements()
                    .ElementAtOrDefault(0);

                // Model groups, detail groups and attached detail groups are each collected here;
                // GetAllGroups uses all three, and the model-group collector is used again for the
                // suffix anomaly search.
                var groupFilt = new FilteredElementCollector(doc);
                groupFilt.OfCategory(BuiltInCategory.OST_IOSModelGroups);

                var detGroupFilt = new FilteredElementCollector(doc);
                detGroupFilt.OfCategory(BuiltInCategory.OST_IOSDetailGroups);

                var perDocGroup = new FilteredElementCollector(doc);
                perDocGroup.OfCategory(BuiltInCategory.OST_IOSAttachedDetailGroups);

                // declare a Element type variable
                Element ele = new FilteredElementCollector(doc)
                    .OfCategory(BuiltInCategory.OST_ProjectInformation)
                    .ToElements()
                    .ElementAtOrDefault(0);

                // The DAO wraps the first project information element, the element that holds the
                // solve tags.
                IElementDao projectInfoDao = ElementDaoFactory.Create(ele);
                var existingEntity = projectInfoDao.GetEntity(solveGroupSchema);
                if (!existingEntity.IsValid())
                {
                    SchemaDto dtoOld = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old();
                    existingEntity = projectInfoDao.GetEntity(dtoOld);
                }

                // declare a Element type variable
                Element ele2 = new FilteredElementCollector(doc)
                    .OfCategory(BuiltInCategory.OST_ProjectInformation)
                    .ToElements()
                    .ElementAtOrDefault(0);

                // This repeats the same query and schema lookup, so existingEntity2 reads the same
                // storage as existingEntity; the seenIds set in GetAllGroups skips the repeated
                // tag ids this produces.
                IElementDao projectInfoDao2 = ElementDaoFactory.Create(ele2);
                var existingEntity2 = projectInfoDao2.GetEntity(solveGroupSchema);
                if (!existingEntity2.IsValid())
                {
                    SchemaDto dtoOld = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old();
                    existingEntity2 = projectInfoDao2.GetEntity(dtoOld);
                }

                var groupsInOrderToCurrentBeCreated = new List<Group>();
                var groupsInOrderToCurrentByIDBeDeleted = new List<Group>();

                // Tags marked IsOriginal go into the second list and all other tags into the
                // first; tags whose group no longer exists are skipped.
                GetAllGroups(groupFilt, detGroupFilt, perDocGroup, existingEntity, existingEntity2, groupsInOrderToCurrentBeCreated, groupsInOrderToCurrentByIDBeDeleted, msg);

                // Unequal counts mean the copies and originals do not pair up, for example 3
                // originals but only 2 tagged copies, so further copies are searched for by name
                // among the model groups.
                if (groupsInOrderToCurrentBeCreated.Count != groupsInOrderToCurrentByIDBeDeleted.Count)
                {
                    var detailServ = new PreviewService();
                    // Null groups and blank type names are dropped, names are trimmed and
                    // comparison ignores case, so " Wall A" and "wall a" count as one name.
                    var ogNames = new HashSet<string>(groupsInOrderToCurrentByIDBeDeleted.Where(g => g?.GroupType != null && !string.IsNullOrWhiteSpace(g.GroupType.Name)).Select(g => g.GroupType.Name.Trim()), StringComparer.OrdinalIgnoreCase);
                    var baseNames = detailServ.BuildOgBaseNames(groupsInOrderToCurrentByIDBeDeleted);

                    groupsInOrderToCurrentBeCreated.AddRange(detailServ.FindSuffixAnomalyGroups(ogNames, baseNames, groupFilt));
                }
                // Anomaly results can repeat groups already in the list; keeping only the first
                // Group per ElementId means no id is deleted or ungrouped twice.
                groupsInOrderToCurrentBeCreated = groupsInOrderToCurrentBeCreated.GroupBy(x => x.Id).Select(y => y.First()).ToList();
                groupsInOrderToCurrentByIDBeDeleted = groupsInOrderToCurrentByIDBeDeleted.GroupBy(x => x.Id).Select(y => y.First()).ToList();
                //END COLLECTING OG ELEMENTS************************************************

                // Deleting the modified/current groups.
                // Wrap in a Transaction since Revit requires one for document changes
                ExtApp.thisApp.RollBackFailures = false;
                // These flags stay set for the whole transaction and are switched back off after
                // the try/catch.
                ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
                ExtApp.thisApp.IgnoreWarnings = true;

                // All stages run in one transaction with a sub-transaction per stage; if an
                // exception leaves this block before t.Commit, disposing the uncommitted
                // transaction rolls every stage back.
                using var t = new Transaction(doc, "Reverse Solve");
                t.Start();

                using (var sub = new SubTransaction(doc))
                {
                    sub.Start();
                    // Only the generated copies are deleted here; the originals are handled in the
                    // next stage.
                    var currentIdsToDelete = groupsInOrderToCurrentBeCreated.Select(g => g.Id).ToList();
                    DeleteElementsSafely(doc, currentIdsToDelete);
                    sub.Commit();
                }

                // Ungroup the OG groups and remove their leftover GroupType definitions, then restore the locks.
                using (var sub = new SubTransaction(doc))
                {
                    sub.Start();
                    // Group type ids are gathered in a separate pass first because UngroupMembers
                    // removes the group instance, after which its GroupType can no longer be read
                    // from it.
                    var groupTypeIdsToDelete = new List<ElementId>();
                    foreach (var ogGroup in groupsInOrderToCurrentByIDBeDeleted)
                    {
                        if (ogGroup is null || !ogGroup.IsValidObject)
                        {
                            continue;
                        }
                        if (ogGroup.GroupType is { IsValidObject: true })
                        {
                            groupTypeIdsToDelete.Add(ogGroup.GroupType.Id);
                        }
                    }
                    foreach (var ogGroup in groupsInOrderToCurrentByIDBeDeleted)
                    {
                        if (ogGroup is null || !ogGroup.IsValidObject)
                        {
                            Logger.LogWarning($"{nameof(SolveTools)}.{nameof(ReverseSolveInPlace)}: Skipping OG group — no longer valid in document.");
                            continue;
                        }
                        ogGroup.UngroupMembers();
                    }
                    // Each group type is deleted in its own try block, so one failure is logged as
                    // a warning and the remaining types are still deleted.
                    foreach (var gtId in groupTypeIdsToDelete)
                    {
                        try
                        {
                            var gt = doc.GetElement(gtId);
                            // The pattern check covers both a null result from GetElement and an
                            // element that is no longer valid.
                            if (gt is { IsValidObject: true })
                            {
                                doc.Delete(gtId);
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning($"{nameof(SolveTools)}.{nameof(ReverseSolveInPlace)}: Could not delete GroupType {gtId}. Error: {ex.Message}");
                        }
                    }

                    var detailService = new PreviewService();
                    // Every lock recorded by PreviewService is turned back on, and the record is
                    // cleared afterwards so a later run does not reapply the same locks.
                    foreach (var lockeItem in detailService.GetLocked())
                    {
                        detailService.SetLockOnDimensionsReferencingRP(doc, lockeItem, true);
                    }
                    detailService.ClearLocked();
                    sub.Commit();
                }

                // Clear the halftone overrides in the solve views
                var solveViews = SettingTools.GetSolveViews(doc, true);
                foreach (var solveView in solveViews)
                {
                    // Elements whose bounding box lies inside this cube, -100 to 100 on each axis
                    // in internal units, and elements not wholly inside it both get their
                    // halftone cleared.
                    var outline = new Outline(new XYZ(-100d, -100d, -100d), new XYZ(100d, 100d, 100d));
                    var insideFilter = new BoundingBoxIsInsideFilter(outline);
                    var viewCollector = new FilteredElementCollector(doc, solveView.View.Id);
                    viewCollector.WhereElementIsNotElementType().WherePasses(new LogicalOrFilter(insideFilter, new BoundingBoxIsInsideFilter(outline, true)));
                    foreach (Element viewElement in viewCollector)
                    {
                        // The override is copied from the current settings so only halftone
                        // changes and every other override on the element is kept.
                        var currentOverrides = solveView.View.GetElementOverrides(viewElement.Id);
                        var newOverrides = new OverrideGraphicSettings(currentOverrides);
                        newOverrides.SetHalftone(false);
                        // Each element gets its own sub-transaction inside the outer transaction,
                        // so overrides are committed one element at a time.
                        using (var overrideSub = new SubTransaction(doc))
                        {
                            overrideSub.Start();
                            solveView.View.SetElementOverrides(viewElement.Id, newOverrides);
                            overrideSub.Commit();
                        }
                    }
                }

                // Worksets exist only in workshared models; there, the active workset returns to
                // the id saved by WorkSetSaves.
                if (doc.IsWorkshared)
                {
                    WorksetTable worksetTable = doc.GetWorksetTable();
                    worksetTable.SetActiveWorksetId(WorkSetSaves.GetSavedWorksetId());
                }

                using (var sub = new SubTransaction(doc))
                {
                    sub.Start();
                    // Only the entity under the current schema is checked and deleted here, after
                    // every restore stage has committed.
                    if (projectInfoDao.GetEntity(solveGroupSchema).IsValid())
                    {
                        projectInfoDao.DeleteEntity(solveGroupSchema);
                        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ReverseSolveInPlace)}: Schema cleared after successful restore.");
                    }
                    sub.Commit();
                }

                t.Commit();
            }
            catch (Exception ex)
            {
                // Exceptions are reported in a dialog and logged but not rethrown, so the caller
                // continues and the cleanup below still runs.
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("reversing solve");

                Logger.LogError("ReverseSolveInPlace", ex);
            }
            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
            ExtApp.thisApp.IgnoreWarnings = false;
            var testingAddInShowBar = new ShowRestoreModelBarCommand();

            testingAddInShowBar.HideOptBar();
            GarbeRenAvailable.IsSIP = false;
        }

        /// <summary>
        /// Groups from the three collectors are indexed by ElementId, and each valid DAO's "Groups"
        /// list is read. Each entry gives a GroupID, GroupName and IsOriginal; originals go to
        /// OGGroups and the rest to groupsToBeDeleted. An entry that fails to read is logged and
        /// skipped, while a failure outside the entry loop is logged and rethrown.
        /// </summary>
        public static void GetAllGroups(FilteredElementCollector groupFilt, FilteredElementCollector detailGroupFilt, FilteredElementCollector notAttachedDetailGroupFilt, IEntityDao groupEnt, IEntityDao detailGroupEnt, List<Group> groupsToBeDeleted, List<Group> OGGroups, string msg)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(GetAllGroups)}");

            // Build an ElementId -> Group dictionary once, so each tag is a single lookup.
            var groupById = new Dictionary<long, Group>();
            foreach (var element in groupFilt)
            {
                if (element is Group g && g.IsValidObject)
                    groupById[g.Id.Value] = g;
            }
            foreach (var element in detailGroupFilt)
            {
                // Because of the ContainsKey check, when an id appears in more than one collector
                // the model-group entry collected first is the one kept.
                if (element is Group g && g.IsValidObject && !groupById.ContainsKey(g.Id.Value))
                    groupById[g.Id.Value] = g;
            }
            foreach (var element in notAttachedDetailGroupFilt)
            {
                if (element is Group g && g.IsValidObject && !groupById.ContainsKey(g.Id.Value))
                    groupById[g.Id.Value] = g;
            }

            try
            {
                // Dedupe tag ids across both DAOs before matching, so a tag owned by
                // both the model-group and detail-group daos does not push the same group twice.
                var seenIds = new HashSet<long>();

                foreach (var entityDao in new[] { groupEnt, detailGroupEnt })
                {
                    // A DAO with no valid entity is skipped, so a document without tags yields two
                    // empty lists rather than an error.
                    if (!entityDao.IsValid())
                    {
                        continue;
                    }

                    foreach (var ent in entityDao.Get<IList<Autodesk.Revit.DB.ExtensibleStorage.Entity>>("Groups"))
                    {
                        try
                        {
                            var entity = EntityDaoFactory.CreateFromEntity(ent);
                            var groupId = SettingTools.GetFieldValueRelatedToElementId(entity, "GroupID");
                            // HashSet.Add returns false for an id already seen, so if id 501
                            // appears under both DAOs, only its first entry is used.
                            if (!seenIds.Add(groupId))
                            {
                                continue;
                            }
                            var nm = entity.Get<string>("GroupName");
                            var isOriginal = entity.Get<bool>("IsOriginal");

                            Group foundGroup = null;
                            if (!groupById.TryGetValue(groupId, out foundGroup))
                            {
                                // Tag references a group that no longer exists in the document
                                // (deleted in Revit but tag not yet cleaned up). Skip instead of crashing.
                                Logger.LogWarning($"{nameof(SolveTools)}.{nameof(GetAllGroups)}: Group ID={groupId} Name='{nm}' IsOriginal={isOriginal} not found in document — skipping.");
                                continue;
                            }

                            if (isOriginal)
                            {
                                OGGroups.Add(foundGroup);
                            }
                            else
                            {
                                groupsToBeDeleted.Add(foundGroup);
                            }
                        }
                        catch (Exception ex)
                        {
                            // The failing entry is skipped and the loop moves on to the remaining
                            // tags.
                            Logger.LogWarning(ex);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                msg = "Unable to collect all groups. If a new group was added outside of what GarbeRen created this will result in failure. Please retry without adding a new group(s).";
                Logger.LogError("GetAllGroups", ex);
                // Rethrowing hands the failure to the caller's catch block, which reports it
                // before any transaction has started.
                throw;
            }
        }

        /// <summary>
        /// Returns early unless the settings ask to remove unassigned detail bubbles and
        /// GetDetailBubbles with true finds at least one. The destination is the source document
        /// itself unless a UIApplication is passed and a destination project is opened. The bubbles
        /// are updated against the viewports on the detail sheets, and the review model then
        /// removes the selected elements.
        /// </summary>
        private static void SolvePurgeDetails(Document sourceDoc, string lspecfile, UIApplication uiApp = null)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolvePurgeDetails)}");

            DetailSettingsViewModel detInfo = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecfile, null, false);

            if (!detInfo.RemoveAllUnassignedDetailsDetailBubbles) return;
            if (!DetailSettingTools.GetDetailBubbles(sourceDoc, true).Any()) return;

            // The early check uses the true form of GetDetailBubbles, while the bubbles actually
            // processed come from the false form.
            List<AnnotationSymbol> allBubbles = DetailSettingTools.GetDetailBubbles(sourceDoc, false);
            Document destinationDoc = sourceDoc;

            // Open the destination project before reporting
            if (uiApp != null)
            {
                destinationDoc = DetailSettingTools.OpenDestinationProject(uiApp, lspecfile, detInfo);
                // When the destination cannot be opened, the failure is recorded on the shared
                // status object if one exists, and nothing in the source is changed.
                if (destinationDoc == null)
                {
                    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(SolvePurgeDetails)}: OpenDestinationProject returned Nothing");
                    if (ExtApp.thisApp?.sl != null)
                    {
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", "Error purging details: Failed to open destination project."));
                    }
                    return;
                }
            }

            // Sheets and viewports are read from the destination, while bubble updates and
            // removals are applied to the source document.
            List<ViewSheet> allSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, detInfo);
            List<Viewport> allViewPorts = DetailSettingTools.GetViewPortsInSheets(destinationDoc, allSheets, null);

            // Update DetailBubbles and Review
            DetailSettingTools.UpdateDetailBubblesInformation(sourceDoc, allBubbles, allViewPorts);
            DetailSettingTools.RemoveUnusedDetailBubbles(sourceDoc);
            // The review model is created only when there is at least one bubble or viewport to
            // compare.
            if (allBubbles.Any() || allViewPorts.Any())
            {
                ReviewDetailAssociationsViewModel reviewAssoc = new ReviewDetailAssociationsViewModel(sourceDoc, allBubbles, allViewPorts, destinationDoc);
                reviewAssoc.RemoveSelElements(true);
            }

            // A differing path means a separate project was opened. It is synchronized with
            // central when workshared, then saved and closed by Close(true); the source document
            // itself is never closed here.
            if (!String.Equals(destinationDoc.PathName, sourceDoc.PathName))
            {
                if (destinationDoc.IsWorkshared)
                {
                    SolveTools.SynchronizeWithCentral(destinationDoc);
                }
                destinationDoc.Close(true);
            }
        }

        /// <summary>
        /// The detail settings and the selected reference project are checked first, and a missing
        /// template sheet stops the run with a recorded failure. Bubbles are read from the target
        /// model, and details are imported from the linked reference document into the destination.
        /// Details are then collected from the target into the destination, and the detail sheets
        /// are added to the selected PDF output sets. Finally, a separately opened destination is
        /// synchronized if workshared, then saved and closed.
        /// </summary>
        public static void SolveCollectDetails(Document doc, string lspecfile, Document sourceDocForRevitLink, UIApplication uiapp = null)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveCollectDetails)}");

            DetailSettingsViewModel detInfo = DetailSettingTools.GetDetailSettingsViewModel(doc, lspecfile, sourceDocForRevitLink, true);
            if (!DetailSettingTools.IsSelReferenceProjectGood(doc, lspecfile, sourceDocForRevitLink) || detInfo.SelTemplateSheet is null)
            {
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", "Error collecing details : Please check Detail Settings."));
                return;
            }

            RevitLinkModel revitlink = DetailSettingTools.GetSelReferenceProject(doc, lspecfile, sourceDocForRevitLink);
            // The reference document is resolved through the Revit link chosen in the detail
            // settings.
            Document referenceDoc = ProjectTools.GetDocumentFromRevitLink(doc, revitlink);

            List<AnnotationSymbol> allBubbles = DetailSettingTools.GetDetailBubbles(doc, false);

            if (!allBubbles.Any()) return; // target model has no detail bubbles — nothing to collect

            // dvs is filled by ImportDetails through its ref parameter with the drafting views
            // that the import produces.
            List<ViewDrafting> dvs = null;

            UIDocument targetUIDoc = new UIDocument(doc);

            Document destinationDoc = doc;

            // Open the destination project before reporting
            if (uiapp != null)
            {
                // An opened destination project replaces doc as the place where details are
                // imported, collected and added to output sets.
                destinationDoc = DetailSettingTools.OpenDestinationProject(uiapp, lspecfile, detInfo);
                if (destinationDoc == null)
                {
                    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(SolveCollectDetails)}: OpenDestinationProject returned Nothing");
                    if (ExtApp.thisApp?.sl != null)
                    {
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", "Error collecting details: Failed to open destination project."));
                    }
                    return;
                }
            }

            DetailSettingTools.ImportDetails(destinationDoc, detInfo, allBubbles, referenceDoc, ref dvs, true);

            // The imported drafting views are closed before details are collected, and
            // CloseViewAfterImporting is called again with the same list afterwards.
            if (dvs.Any()) DetailSettingTools.CloseViewAfterImporting(destinationDoc, dvs);

            DetailSettingTools.CollectDetails(doc, destinationDoc, detInfo, allBubbles, true);

            DetailSettingTools.CloseViewAfterImporting(destinationDoc, dvs);

            // The UIApplication, which may be null, is passed through so the output-set step runs
            // with the same application context.
            AddDetailSheetsToSelectedPDFOutputSets(destinationDoc, detInfo, lspecfile, uiapp);

            if (!String.Equals(destinationDoc.PathName, doc.PathName))
            {
                if (destinationDoc.IsWorkshared)
                {
                    SolveTools.SynchronizeWithCentral(destinationDoc);
                }
                destinationDoc.Close(true);
            }
        }
    }
}
