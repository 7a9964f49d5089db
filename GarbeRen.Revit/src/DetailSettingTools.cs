/*
 * Collects the drafting views that generic-annotation detail bubbles point to, copies them from a
 * linked reference document into the host project, and lays them out on detail sheets built from a
 * title-block template. Settings are loaded from the spec file through GarbeRenXml into a
 * DetailSettingsViewModel. Most higher-level methods read the template sheet, the default sort row
 * and the per-row sheet names and numbers from that view model. CollectDetails runs the main
 * pipeline: resolve the details, size-sort them on a temporary sheet, reconcile existing detail
 * sheets, build new sheets through DetailsGrid, write sheet and viewport numbers back into the
 * bubbles, then apply template sheet parameters. Document changes happen in many short
 * transactions, one per step or item, and most per-item failures are logged and skipped rather
 * than thrown. Problems the user should see go to a message box, or in a solving run to
 * ExtApp.thisApp.sl.GarbeRenFailureMessages.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.FailureProcessor;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Text;
using System.Windows;
using static GarbeRen.Revit.ViewModels.DetailSettingsViewModel;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Holds no instance state: every member is static, and the constants below are the names that
    /// every bubble lookup and bubble update in this class depends on.
    /// </summary>
    public sealed class DetailSettingTools
    {
        /// <summary>
        /// Bubbles are recognised only by this exact family name, compared case-sensitively against
        /// the family of each generic annotation's symbol type.
        /// </summary>
        public const string NameOfBubbleFamily = "DetailBubble(GarbeRen)";
        /// <summary>
        /// Bubble parameter holding the name of the drafting view the bubble refers to; grouping,
        /// viewport matching and bubble updates all compare view names against its value string.
        /// </summary>
        public const string ParameterNameOfDetailId = "DetailID";
        /// <summary>
        /// Bubble parameter that receives the sheet number of the viewport placed for the bubble's
        /// detail.
        /// </summary>
        public const string ParameterNameOfSheetNumber = "SheetNumber";
        /// <summary>
        /// Bubble parameter that receives the viewport's detail number once the detail is placed.
        /// </summary>
        public const string ParameterNameOfViewPortNumber = "ViewPortNumber";
        /// <summary>
        /// Name given to the synthetic detail model that gathers bubbles whose DetailID matches no
        /// drafting view; CollectDetails looks for this name to report invalid ids separately.
        /// </summary>
        public const string InvalidViewName = "Invalid View Drafting";

        public static void SaveDetailSettings(string path, DetailSettingsModel detailModel)
        {
            // Maps the domain model to the XML DTO and writes it to path; any failure in mapping
            // or writing is only logged, so the caller gets no signal that nothing was saved.
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(SaveDetailSettings)}");
            try
            {
                RevitDetailSettingsModelDto detailSettingsModel = new DetailSettingsModelMapper().MapToDto(detailModel);
                GarbeRenXml.SaveRevitDetailSettings(path, detailSettingsModel);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// On a read or mapping failure the default-constructed model created here is returned
        /// instead of an exception reaching the caller.
        /// </summary>
        public static DetailSettingsModel GetDetailSettings(string path)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetDetailSettings)}");
            DetailSettingsModel detailModel = new DetailSettingsModel();
            try
            {
                RevitDetailSettingsModelDto detailSettingsModelDto = GarbeRenXml.GetRevitDetailSettings(path);
                detailModel = new DetailSettingsModelMapper().MapToDomain(detailSettingsModelDto);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
            return detailModel;
        }

        public static string GetPropertyOfTemplateSheet(FamilySymbol template, string propertyName)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetPropertyOfTemplateSheet)}");
            string str = "";
            try
            {
                // When the parameter does not exist, LookupParameter yields null and the chained
                // call throws; the catch logs it and the empty string is returned.
                str = template.LookupParameter(propertyName).AsValueString();
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
            return str;
        }

        public static DetailSettingsViewModel GetDetailSettingsViewModel(Document doc, string path, Document sourceDocForRevitLink = null, bool getTemplateSheetDetailsFiles = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetDetailSettingsViewModel)}");
            // The view model is bound to doc, records the spec path, then takes its values from
            // the settings freshly read from disk.
            DetailSettingsViewModel settingsViewModel = new DetailSettingsViewModel(doc);
            settingsViewModel.lspecFile = path;
            DetailSettingsModel detailModel = new DetailSettingsModel();
            detailModel = GetDetailSettings(path);
            // The optional link document and template-sheet flag are passed straight into
            // CopyFrom, which resolves the stored selections against the documents.
            settingsViewModel.CopyFrom(detailModel, sourceDocForRevitLink, getTemplateSheetDetailsFiles);
            return settingsViewModel;
        }

        public static bool IsSettingsGoodForPurging(Document doc, string path)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(IsSettingsGoodForPurging)}");
            // Like the other query helpers below, this rebuilds the whole view model from the spec
            // file on each call and returns a single derived value.
            DetailSettingsViewModel settingsViewModel = GetDetailSettingsViewModel(doc, path);
            return settingsViewModel.IsSettingsGoodForPurging();
        }

        public static bool IsSelReferenceProjectGood(Document doc, string path, Document sourceDocForRevitLink = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(IsSelReferenceProjectGood)}");
            // sourceDocForRevitLink is forwarded so the reference project can be resolved against
            // a document other than doc.
            DetailSettingsViewModel settingsViewModel = GetDetailSettingsViewModel(doc, path, sourceDocForRevitLink);
            return settingsViewModel.IsSelReferenceProjectGood();
        }

        public static RevitLinkModel GetSelReferenceProject(Document doc, string path, Document sourceDocForRevitLink = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetSelReferenceProject)}");
            DetailSettingsViewModel settingsViewModel = GetDetailSettingsViewModel(doc, path, sourceDocForRevitLink);
            return settingsViewModel.SelReferenceProject;
        }

        public static FamilySymbol GetSelTemplateSheet(Document doc, string path)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetSelTemplateSheet)}");
            DetailSettingsViewModel settingsViewModel = GetDetailSettingsViewModel(doc, path);
            return settingsViewModel.SelTemplateSheet;
        }

        public static ElementType GetSelTemplateViewTitle(Document doc, string path)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetSelTemplateViewTitle)}");
            DetailSettingsViewModel settingsViewModel = GetDetailSettingsViewModel(doc, path);
            return settingsViewModel.SelTemplateViewTitle;
        }

        public static RevitProjectFile GetSelDestinationProjectFile(Document doc, string path)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetSelDestinationProjectFile)}");
            DetailSettingsViewModel settingsViewModel = GetDetailSettingsViewModel(doc, path);
            return settingsViewModel.SelDestinationProject;
        }

        public static List<AnnotationSymbol> GetDetailBubbles(Document doc, bool getBubbleWithBlankDetailId = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetDetailBubbles)}");
            // Bubbles are selected in three stages: generic annotation family instances, then the
            // bubble family by name, then the DetailID check in the loop.
            List<AnnotationSymbol> detailBubbles = new List<AnnotationSymbol>();
            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector.OfCategory(BuiltInCategory.OST_GenericAnnotation);
            collector.OfClass(typeof(FamilyInstance));

            // Every generic-annotation family instance is cast to AnnotationSymbol before the
            // family name is inspected.
            IEnumerable<AnnotationSymbol> annoSymbols = collector.Select(AnnoSym => (AnnotationSymbol)AnnoSym);
            IEnumerable<AnnotationSymbol> detailBubblesCollector = annoSymbols.Where(AnnoSym => String.Compare(AnnoSym.AnnotationSymbolType.Family.Name, DetailSettingTools.NameOfBubbleFamily, false) == 0);
            foreach (AnnotationSymbol bb in detailBubblesCollector)
            {

                Parameter detailIdParameter = bb.LookupParameter(DetailSettingTools.ParameterNameOfDetailId);
                // Bubbles without a DetailID parameter are dropped whatever the flag says.
                if (detailIdParameter == null)
                    continue;
                // Blank ids are dropped unless getBubbleWithBlankDetailId is true; for example a
                // bubble with DetailID "" is skipped by default but kept when
                // RemoveUnusedDetailBubbles asks for blanks.
                if (String.IsNullOrEmpty(detailIdParameter.AsValueString()) && getBubbleWithBlankDetailId== false) 
                    continue;
                else
                    detailBubbles.Add(bb);
            }

            return detailBubbles;
        }

        public static List<ViewDraftingModel> GetDetailsWithAssociatedAssignedBubbles(Document doc, List<AnnotationSymbol> bubbles, Document geometryDoc, Document sourceDoc = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetDetailsWithAssociatedAssignedBubbles)}");
            // Returns one model per drafting view that at least one bubble resolves to, plus one
            // trailing model named InvalidViewName for all unresolved bubbles.
            List<ViewDraftingModel> details = new List<ViewDraftingModel>();

            // An empty bubble list returns the empty result before any grouping or document
            // lookup.
            if (!bubbles.Any()) return details;

            // Without a separate source document, views are resolved in doc itself.
            if (sourceDoc == null) sourceDoc = doc;
            Dictionary<ElementId, List<AnnotationSymbol>> groupedBubbles = GroupBubblesByDetailId(bubbles, sourceDoc);

            ViewDraftingModel invalidViewRef = new ViewDraftingModel();
            invalidViewRef.ViewDraftingName = InvalidViewName;
            List<DetailBubbleModel> allInvalidBubbles = new List<DetailBubbleModel>();

            foreach (KeyValuePair<ElementId, List<AnnotationSymbol>> bubbleGroup in groupedBubbles)
            {
                // A group keyed by ElementId.InvalidElementId resolves to null here, so every
                // bubble whose DetailID matched no view falls into the invalid branch.
                ViewDrafting vd = (ViewDrafting)sourceDoc.GetElement(bubbleGroup.Key);
                if (vd == null)
                {
                    // Bubble models are built against geometryDoc, which is null when reached
                    // through GetDetailsFromSourceDocument.
                    allInvalidBubbles.AddRange(bubbleGroup.Value.Select(ans => new DetailBubbleModel(geometryDoc, ans)));
                    continue;
                }

                ViewDraftingModel detail = new ViewDraftingModel(vd);
                // Each resolved view keeps the bubbles that point at it, so later steps can write
                // sheet and viewport numbers back to exactly those bubbles.
                detail.DetailBubbles = new System.Collections.ObjectModel.ObservableCollection<DetailBubbleModel>(bubbleGroup.Value.Select(ans => new DetailBubbleModel(geometryDoc, ans)));
                details.Add(detail);
            }

            invalidViewRef.DetailBubbles = new System.Collections.ObjectModel.ObservableCollection<DetailBubbleModel>(allInvalidBubbles);
            // The invalid-view model is appended only when at least one bubble was unresolved, and
            // it is always last.
            if (invalidViewRef.DetailBubbles.Any()) details.Add(invalidViewRef);

            return details;
        }

        public static List<ViewDraftingModel> GetDetailsFromSourceDocument(Document doc, List<AnnotationSymbol> bubbles, Document sourceDoc = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetDetailsFromSourceDocument)}");

            // Same grouping with no geometry document, so the bubble models carry a null document.
            return GetDetailsWithAssociatedAssignedBubbles(doc, bubbles, null, sourceDoc);

        }

        private static Dictionary<ElementId, List<AnnotationSymbol>> GroupBubblesByDetailId(List<AnnotationSymbol> bubbles, Document sourceDoc)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GroupBubblesByDetailId)}");
            // Keys are drafting-view ids in sourceDoc; ElementId.InvalidElementId collects bubbles
            // whose DetailID names no drafting view.
            Dictionary<ElementId, List<AnnotationSymbol>> groupedBubbles = new Dictionary<ElementId, List<AnnotationSymbol>>();
            foreach (AnnotationSymbol bb in bubbles)
            {
                // Check for parameters
                Parameter prDetailId = bb.LookupParameter(DetailSettingTools.ParameterNameOfDetailId);
                // Bubbles without the DetailID parameter are left out of every group, including
                // the invalid one.
                if (prDetailId == null) { continue;}
                string detailId = prDetailId.AsValueString();

                // A new collector is built for each bubble, so the cost is one full scan of the
                // drafting views per bubble.
                FilteredElementCollector drafting = new FilteredElementCollector(sourceDoc);
                drafting.OfClass(typeof(ViewDrafting));

                // Matching is by exact, case-sensitive view name. For example, bubbles A and B
                // with "D-1" and C with "X", and one view named D-1, give {D-1's id: [A, B],
                // InvalidElementId: [C]}.
                IEnumerable<ViewDrafting> vds = drafting.Select(vd => (ViewDrafting)vd).Where(vd => String.Compare(vd.Name, detailId, false) == 0);
                if (!vds.Any())
                {
                    // No drafting view with this name: group the bubble under the invalid id
                    // so that it is reported as an invalid view.
                    ElementId invalidKey = ElementId.InvalidElementId;
                    if (!groupedBubbles.ContainsKey(invalidKey)) groupedBubbles.Add(invalidKey, new List<AnnotationSymbol>());
                    if (groupedBubbles.ContainsKey(invalidKey)) groupedBubbles[invalidKey].Add(bb);
                    continue;
                }
                // If several drafting views share the name, the bubble is added to each of their
                // groups.
                foreach (ViewDrafting vd in vds)
                {
                    ElementId vdId = vd.Id;
                    if (!groupedBubbles.ContainsKey(vdId)) groupedBubbles.Add(vdId, new List<AnnotationSymbol>());
                    if (groupedBubbles.ContainsKey(vdId)) groupedBubbles[vdId].Add(bb);
                }

            }
            return groupedBubbles;
        }

        /// <summary>
        /// Copies the given drafting views from the linked reference project into doc. Views whose
        /// names do not yet exist in doc are copied right away. For names already present, the
        /// existing view element is kept and only its contents are replaced. That happens after the
        /// user confirms, or with no dialog in a solving run with ReplaceAllExistingDetails set.
        /// Returns false when the link document cannot be found or the replacement is declined;
        /// views copied before that point stay in doc. closedViewDrafting receives only the newly
        /// copied views.
        /// </summary>
        public static bool ImportDetailsFromRevitLink(Document doc, DetailSettingsViewModel viewModel, List<ViewDraftingModel> viewDraftingModels, List<ViewDrafting> closedViewDrafting, bool IsSolvingProcess = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(ImportDetailsFromRevitLink)}");
            bool success = true;
            // Drafting views already in the host document; their names decide which incoming views
            // are conflicts.
            FilteredElementCollector detailTitles = new FilteredElementCollector(doc);
            detailTitles.OfClass(typeof(ViewDrafting));

            // The link document is resolved from the view model's selected reference project, not
            // from the documents the bubbles came from.
            Document sourceDoc  = ProjectTools.GetDocumentFromRevitLink(doc, viewModel.SelReferenceProject);

            // success is still true here, so this returns false.
            if (sourceDoc == null) return !success;

            FilteredElementCollector secondaryTitles = new FilteredElementCollector(sourceDoc);
            secondaryTitles.OfClass(typeof(ViewDrafting));

            // Lazy query over the models that carry a drafting view; models without one are never
            // imported. It is re-evaluated each time it is enumerated below.
            IEnumerable<ViewDrafting> secondaryTitlesCollector = viewDraftingModels.Select(vdm => vdm.ViewDrafting).Where(vm => vm != null);

            // True when any name in doc equals any incoming name, compared case-sensitively.
            bool matchFound = detailTitles.Any(dv1 => secondaryTitlesCollector.Any(dv2 => String.Compare(dv1.Name, dv2.Name, false) == 0));

            if (matchFound)
            {
                // Incoming views whose names already exist in doc; these are replaced rather than
                // copied.
                var conflictTitles = secondaryTitlesCollector.Where(dv1 => detailTitles.Any(dv2 => String.Compare(dv1.Name, dv2.Name, false) == 0)).ToList();

                // Everything else is copied as new views. ViewDraftingComparer decides which
                // incoming views count as the same when removing the conflicts.
                var nonConflictTitles = secondaryTitlesCollector.Except(conflictTitles, new ViewDraftingComparer()).ToList();

                if(nonConflictTitles.Count > 0)
                {
                    // New views are copied before any prompt, so they stay in doc even if the
                    // replacement is later declined.
                    DuplicateDraftingViews(sourceDoc, nonConflictTitles, doc);
                    closedViewDrafting.AddRange(nonConflictTitles);
                }
                
                if (conflictTitles.Any())
                {

                    ObservableCollection<ViewDraftingModel> selectedDraftingViews = null;
                    // In a solving run with ReplaceAllExistingDetails, every conflicting view is
                    // taken from the dialog view model's master list and no dialog is shown.
                    if (IsSolvingProcess && viewModel.ReplaceAllExistingDetails)
                    {
                        ReplaceViewDraftingViewModel replaceViewDraftingViewModel = new ReplaceViewDraftingViewModel(conflictTitles);
                        selectedDraftingViews = replaceViewDraftingViewModel.MasterSetDraftingViews;
                    }
                    else
                    {
                        MessageBoxResult res = MessageBox.Show(
                       "There are existing details in the project that will be replaced. Do you want to proceed with the replacement?",
                       "Replace Existing Details",
                       MessageBoxButton.YesNo,
                       MessageBoxImage.Question);

                        // Answering No leaves selectedDraftingViews null, which ends the import
                        // with false below.
                        if (res == MessageBoxResult.Yes)
                            selectedDraftingViews = ShowReplaceViewDrafting(conflictTitles);
                    }

                    // A cancelled dialog also yields null here, so the method returns false.
                    if (selectedDraftingViews == null) return !success;
                    // An empty selection replaces nothing but still returns true.
                    if (selectedDraftingViews.Count > 0)
                    {
                        // From here on, only the views the user selected are replaced.
                        conflictTitles = selectedDraftingViews.Select(viewDraftingModel => viewDraftingModel.ViewDrafting).ToList();

                        IEnumerable<Element> oldViewsCollector = detailTitles.Where(dv1 => conflictTitles.Any(dv2 => String.Compare(dv1.Name, dv2.Name, false) == 0));

                        // The old views are materialised so the set being replaced is fixed before
                        // ReplaceDraftingViews edits doc.
                        IEnumerable<Element> oldViews = oldViewsCollector.ToList();
                        ReplaceDraftingViews(sourceDoc, conflictTitles, oldViews, doc);
                    }
                }

                

            }
            else {
                // No name clashes: every incoming view is copied as a new view and reported as
                // newly copied.
                DuplicateDraftingViews(sourceDoc, secondaryTitlesCollector, doc);
                closedViewDrafting.AddRange(secondaryTitlesCollector.ToList());
            }

            return success;

        }
        public static void CloseViewAfterImporting(Document doc, List<ViewDrafting> details)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CloseViewAfterImporting)}");
            // Open views are refreshed first, then each open UI view whose view name equals a name
            // in details is closed; the match is by name only, so any open view sharing such a
            // name is closed too.
            UIDocument uidoc = new UIDocument(doc);
            uidoc.UpdateAllOpenViews();
            ICollection<UIView> views =uidoc.GetOpenUIViews();

            var vdNames = details.Select(vd => vd.Name);
            foreach (var view in views)
            {
                View v = (View)doc.GetElement(view.ViewId);
                if (vdNames.Contains(v.Name))
                    view.Close();
            }
        }
        private static int ReplaceDraftingViews(Document fromDocument, IEnumerable<ViewDrafting> fromViews, IEnumerable<Element> toViews, Document toDocument)
        {
           Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(ReplaceDraftingViews)}");
            // Returns the total number of detail elements copied into the replaced views, not the
            // number of views.
            int count = 0;

           List<ElementId> fromElementIds = fromViews.AsEnumerable().ToList().ConvertAll(view => view.Id);
            List<ElementId> toElementIds = toViews.AsEnumerable().ToList().ConvertAll(view => view.Id);

            // Source and destination views are paired by equal names; a source view with no
            // same-named target is skipped.
            Dictionary<ElementId, ElementId> views = MapElementIdDraftingView(fromDocument, fromElementIds, toElementIds, toDocument);

            foreach (ElementId key in views.Keys)
            {
                // For each pair, the target view keeps its element but its contents are deleted
                // and refilled from the source; checked makes an overflowing total throw.
                count = checked(count + ReplaceDetailingAcrossViews(fromDocument.GetElement(key) as View, toDocument.GetElement(views[key]) as View));
            }
             
            return count;
        }
        public static int DuplicateDraftingViews(Document fromDocument, IEnumerable<ViewDrafting> views, Document toDocument)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(DuplicateDraftingViews)}");
            // Copies the view elements first, then their contents; the returned count is the
            // number of detail elements copied, not views.
            int count = 0;

            List<ElementId> fromElementIds = views.AsEnumerable().ToList().ConvertAll(view => view.Id);


            // One transaction copies all the view elements; the map pairs each source view with
            // its copy by name.
            Dictionary<ElementId, ElementId> duplicatedViews = DuplicateElementsAcrossDocuments(fromDocument, fromElementIds, toDocument);

            foreach (ElementId key in duplicatedViews.Keys)
            {
                try
                {
                    View sourceView = fromDocument.GetElement(key) as View;
                    View destinationView = toDocument.GetElement(duplicatedViews[key]) as View;

                    // A pair that does not resolve to views on both sides is logged and skipped.
                    if (sourceView == null || destinationView == null)
                    {
                        Logger.LogWarning($"{nameof(DetailSettingTools)}.{nameof(DuplicateDraftingViews)}: Could not resolve view pair for source ElementId {key} — skipping.");
                        continue;
                    }

                    // Each view's contents are copied in their own transaction, so a failure here
                    // leaves the earlier views already filled.
                    count = checked(count + DuplicateDetailingAcrossViews(sourceView, destinationView));
                }
                catch (Exception exViewCopy)
                {
                    string sourceViewName = "";
                    // The name lookup has its own guard so a second failure cannot replace the
                    // original error being reported.
                    try { sourceViewName = fromDocument.GetElement(key)?.Name; } catch { }
                    string viewCopyMsg = $"Detail Import: Failed to copy contents of view '{sourceViewName}' (ElementId {key}). Error: {exViewCopy.Message}";
                    Logger.LogWarning($"{nameof(DetailSettingTools)}.{nameof(DuplicateDraftingViews)}: {viewCopyMsg}");
                    // The failure is recorded for the solving log only when that log exists;
                    // otherwise it is only written to the logger.
                    if(ExtApp.thisApp.sl != null)
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exViewCopy.StackTrace, viewCopyMsg));
                }
            }


            return count;
        }
        private static Dictionary<ElementId, ElementId> DuplicateElementsAcrossDocuments(Document fromDocument, ICollection <ElementId> elementIds, Document toDocument)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(DuplicateElementsAcrossDocuments)}");
            // Used only to hold the result name; the mapping itself is built by
            // MapElementIdDraftingView.
            Dictionary<ElementId, ElementId> viewIdMapping = new Dictionary<ElementId, ElementId>();
            ICollection<ElementId> toDocumentElementIds;
            using (Transaction transaction = new Transaction(toDocument, "Duplicate elements"))
            {
                // Warnings raised during the copy are suppressed by the failure handler so the
                // commit is not interrupted.
                FailureHandler.SetIgnoreWarningMode(transaction);
                transaction.Start();

                CopyPasteOptions cpo = new CopyPasteOptions();
                // Type-name clashes between the documents are resolved by DuplicateTypeNameHandler
                // instead of a prompt.
                cpo.SetDuplicateTypeNamesHandler(new DuplicateTypeNameHandler());
                toDocumentElementIds = ElementTransformUtils.CopyElements(fromDocument, elementIds, toDocument, Transform.Identity, cpo);
                transaction.Commit();
            }
            // Copies are paired back to sources by name, so a copy whose name differs from its
            // source is left out of the map and gets no contents.
            return MapElementIdDraftingView(fromDocument, elementIds, toDocumentElementIds, toDocument);
        }
        private static int DuplicateDetailingAcrossViews(View fromView, View toView)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(DuplicateDetailingAcrossViews)}");
            // Collects the elements visible in fromView; the inverted filter on InvalidElementId
            // keeps only elements that have a category.
            FilteredElementCollector filteredElementCollector = new FilteredElementCollector(fromView.Document, fromView.Id);
            filteredElementCollector.WherePasses(new ElementCategoryFilter(ElementId.InvalidElementId, true));
            ICollection<ElementId> elementIds = filteredElementCollector.ToElementIds();

            // Filter out elements that cannot be copied (e.g., invalid references)
            var validElementIds = FilterNonCopyableElements(fromView.Document, elementIds, fromView.Name);

            int num = 0;
            // Nothing left to copy means no transaction is opened and 0 is returned.
            if (validElementIds.Count > 0)
            {
                using (Transaction transaction = new Transaction(toView.Document, "Duplicate view detailing"))
                {
                    FailureHandler.SetIgnoreWarningMode(transaction);
                    transaction.Start();
                    CopyPasteOptions cpo = new CopyPasteOptions();
                    cpo.SetDuplicateTypeNamesHandler(new DuplicateTypeNameHandler());
                    // The view-to-view copy with the identity transform keeps each element at its
                    // position in the source view.
                    num = CopyElementsSafely(fromView, validElementIds, toView, cpo);
                    transaction.Commit();
                }
            }
            return num;
        }
        private static List<ElementId> FilterNonCopyableElements(Document doc, ICollection<ElementId> elementIds, string viewName)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(FilterNonCopyableElements)}");
            // Returns the ids that may be copied and reports every dropped id with its reason in a
            // single summary message per view.
            var validElementIds = new List<ElementId>();
            var filteredReasons = new List<string>();

            foreach (var elementId in elementIds)
            {
                // Element ids from the collector are resolved again, so elements that no longer
                // resolve or are no longer valid are caught here.
                Element element = doc.GetElement(elementId);
                // Skip invalid elements and viewports.
                if (element == null || !element.IsValidObject)
                {
                    filteredReasons.Add($"ElementId {elementId} (invalid/null)");
                    Logger.LogWarning($"{nameof(DetailSettingTools)}.{nameof(FilterNonCopyableElements)}: Filtered invalid element {elementId} in view '{viewName}'");
                }
                else if (element is Autodesk.Revit.DB.Viewport)
                {
                    // Viewports are excluded from the copy; their category name, or "No Category",
                    // goes into the reason text.
                    string elementCategory = element.Category != null ? element.Category.Name : "No Category";
                    filteredReasons.Add($"ElementId {elementId} (Type: {element.GetType().Name}, Category: {elementCategory})");
                    Logger.LogWarning($"{nameof(DetailSettingTools)}.{nameof(FilterNonCopyableElements)}: Filtered Viewport element {elementId} in view '{viewName}'");
                }
                else
                {
                    validElementIds.Add(elementId);
                }
            }

            // A single message per view lists all dropped elements, added to the solving log when
            // present and always written to the logger.
            if (filteredReasons.Count > 0)
            {
                string filterMsg = $"Detail Import: Filtered {filteredReasons.Count} non-copyable element(s) from view '{viewName}': {string.Join("; ", filteredReasons)}";
                if (ExtApp.thisApp.sl != null)
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", filterMsg));
                Logger.LogWarning(filterMsg);
            }

            return validElementIds;
        }

        private static int CopyElementsSafely(View fromView, List<ElementId> toCopy, View toView, CopyPasteOptions options)
        {
            // Must run inside a transaction already open on toView's document;
            // DuplicateDetailingAcrossViews provides it.
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CopyElementsSafely)}");
            string viewName = fromView.Name;
            int totalCopied = 0;

            // Try batch copy first
            try
            {
                // On success the count is whatever CopyElements returns, which can differ from
                // toCopy.Count because the call returns the ids of all newly created elements.
                ICollection<ElementId> copied = ElementTransformUtils.CopyElements(fromView, toCopy, toView, Transform.Identity, options);
                totalCopied = copied.Count;
                return totalCopied;
            }
            catch (Exception ex)
            {
                // Batch failed, fall back to individual copy for each element
                Logger.LogWarning($"{nameof(DetailSettingTools)}.{nameof(CopyElementsSafely)}: Batch CopyElements failed for view '{viewName}' with {toCopy.Count} elements. Error: {ex.Message}. Falling back to individual copy.");
            }

            // Fallback: copy elements individually to identify failures
            var failedElements = new List<string>();
            // Each element is retried on its own, so one bad element no longer blocks the rest.
            // For example, 10 elements with one failing give about 9 copies and one failure entry.
            foreach (var elementId in toCopy)
            {
                try
                {
                    var singleElement = new List<ElementId> { elementId };
                    ICollection<ElementId> copied = ElementTransformUtils.CopyElements(fromView, singleElement, toView, Transform.Identity, options);
                    totalCopied += copied.Count;
                }
                catch (Exception ex)
                {
                    // Type and category are looked up only to make the failure entry readable; a
                    // null element is reported as Unknown.
                    Element element = fromView.Document.GetElement(elementId);
                    string elementType = element != null ? element.GetType().Name : "Unknown";
                    string categoryName = element?.Category != null ? element.Category.Name : "No Category";
                    failedElements.Add($"ElementId {elementId} (Type: {elementType}, Category: {categoryName})");
                    Logger.LogWarning($"{nameof(DetailSettingTools)}.{nameof(CopyElementsSafely)}: Failed to copy ElementId {elementId} (Type: {elementType}, Category: {categoryName}) in view '{viewName}'. Error: {ex.Message}");
                }
            }

            // One summary message per view lists every element that failed even on its own.
            if (failedElements.Count > 0)
            {
                string msg = $"Detail Import: Failed to copy {failedElements.Count} element(s) in view '{viewName}': {string.Join("; ", failedElements)}";
                if (ExtApp.thisApp.sl != null)
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", msg));
                Logger.LogWarning(msg);
            }

            return totalCopied;
        }

        private static Dictionary<ElementId, ElementId> MapElementIdDraftingView(Document fromDocument, ICollection<ElementId> fromElementIds, ICollection<ElementId> toElementIds, Document toDocument)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(MapElementIdDraftingView)}");
            // Pairs ids across the two documents by element name. For example, from {D-1: 5, D-2:
            // 6} and to {D-1: 100} the result is {5: 100}, and D-2 stays unmapped.
            Dictionary<ElementId, ElementId> elementIdMapping = new Dictionary<ElementId, ElementId>();

            Dictionary<string, ElementId> fromElementNameMapping = new Dictionary<string, ElementId>();
            foreach (ElementId fromElementId in fromElementIds)
            {
                Element element = fromDocument.GetElement(fromElementId);
                string elementName = element.Name;
                // Elements with an empty name take no part in the pairing.
                if(!String.IsNullOrEmpty(elementName))
                    fromElementNameMapping.Add(elementName, fromElementId);
            }
            Dictionary<string, ElementId> toElementsNameMapping = new Dictionary<string, ElementId>();
            foreach (ElementId toElementId in toElementIds)
            {
                Element element = toDocument.GetElement(toElementId);
                string elementName = element.Name;
                if (!String.IsNullOrEmpty(elementName))
                    toElementsNameMapping.Add(elementName, toElementId);
            }

            foreach (string elementName in fromElementNameMapping.Keys)
            {
                ElementId toElementId = null;
                // The dictionary uses the default ordinal comparer, so names must match exactly,
                // including case.
                if (toElementsNameMapping.TryGetValue(elementName, out toElementId))
                    elementIdMapping.Add(fromElementNameMapping[elementName], toElementId);
            }

            return elementIdMapping;
        }
        private static int ReplaceDetailingAcrossViews(View fromView, View toView)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(ReplaceDetailingAcrossViews)}");
            // Clears the target view: every element with a category is collected from toView's own
            // document.
            FilteredElementCollector filteredElementCollector = new FilteredElementCollector(toView.Document, toView.Id);
            filteredElementCollector.WherePasses(new ElementCategoryFilter(ElementId.InvalidElementId, true));

            ICollection<ElementId> elementIds = filteredElementCollector.ToElementIds();

            if (elementIds.Count > 0)
            {
                // The delete runs in its own transaction, without the warning suppression used for
                // copies, before the copy transaction starts.
                using (Transaction transaction = new Transaction(toView.Document, "Delete view detailing"))
                {
                    transaction.Start();
                    toView.Document.Delete(elementIds);
                    transaction.Commit();
                }
            }
            // DuplicateDetailingAcrossViews filters out non-copyable elements and handles copy failures
            return DuplicateDetailingAcrossViews(fromView, toView);
        }

        public static ObservableCollection<ViewDraftingModel> ShowReplaceViewDrafting(IEnumerable<ViewDrafting> fromViewDrafting)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(ShowReplaceViewDrafting)}");
            // The dialog is stored on ExtApp.thisApp.ReplaceViewDrafting while it is shown
            // modally.
            ReplaceViewDraftingViewModel replaceViewDraftingViewModel = new ReplaceViewDraftingViewModel(fromViewDrafting);
            ExtApp.thisApp.ReplaceViewDrafting = new ReplaceViewDrafting(replaceViewDraftingViewModel);
            // A null result from ShowDialog counts as false, so only an explicit OK returns the
            // selection; Cancel or closing the window returns null.
            if (ExtApp.thisApp.ReplaceViewDrafting.ShowDialog() ?? false)
                    return replaceViewDraftingViewModel.SelDraftingViews;

            return null;
        }
        public static List<ViewSheet> GetExistingDetailSheets(Document doc, DetailSettingsViewModel viewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetExistingDetailSheets)}");
            // A sheet qualifies when one of its title blocks uses the template type and its name
            // and number prefix match the default row or one of the sort rows; a sheet is added
            // once for each such title block.
            List<ViewSheet> viewSheets = new List<ViewSheet>();
            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector.OfCategory(BuiltInCategory.OST_TitleBlocks);
            collector.OfClass(typeof(FamilyInstance));
            if (!collector.Any()) return viewSheets;

            foreach (FamilyInstance _fi in collector)
            {
                try
                {
                    // A title block owned by a view that is not a sheet makes this cast throw; the
                    // catch below logs it and moves on to the next instance.
                    ViewSheet vs = (ViewSheet)doc.GetElement(_fi.OwnerViewId);
                    if (vs == null) { continue; }

                    Parameter prSheetName = vs.LookupParameter("Sheet Name");
                    Parameter prSheetNumber = vs.LookupParameter("Sheet Number");
                    // Sheets lacking either built-in parameter are ignored.
                    if (prSheetName == null || prSheetNumber == null) { continue; }

                    FamilySymbol fs = _fi.Symbol;
                    bool isTemplateMatched = false;
                    ElementId templateSheetId = viewModel.SelTemplateSheet.Id;
                    // The template id is re-resolved for each title block, falling back to the
                    // project's first title block when the selected one is missing in doc.
                    HandleMissingTemplateSheetDuringLotJob(doc, viewModel, ref templateSheetId);
                    if (fs.Id == templateSheetId)
                        isTemplateMatched = true;

                    string prSheetNumberPrefix = "";
                    string selSheetNumberPrefix = "";
                    String letter = "";

                    // Argument order puts the digits into letter and the leading non-digit text
                    // into the prefix variable. For example, "D-003" gives prefix "D-".
                    GetNumberAndLetterFromInitialNumber(prSheetNumber.AsValueString(), ref letter, ref prSheetNumberPrefix);
                    GetNumberAndLetterFromInitialNumber(viewModel.DefaultSortSubData.InitialSheetNumber, ref letter, ref selSheetNumberPrefix);

                    // Equals is ordinal and case-sensitive, so "Details" and "details" do not
                    // match.
                    if ((prSheetName.AsValueString().Equals(viewModel.DefaultSortSubData.SheetName) && prSheetNumberPrefix.Equals(selSheetNumberPrefix)
                       && isTemplateMatched))
                    {
                        viewSheets.Add(vs);
                        continue;
                    }

                    // Failing the default row, each sort row is tried; empty row fields fall back
                    // to the default row's values, and the first match adds the sheet.
                    if (viewModel.SortSubSortRows.Any())
                    {
                        foreach (var drData in viewModel.SortSubSortRows)
                        {
                            string sheetName = drData.SheetName;
                            string initialSheetNumber = drData.InitialSheetNumber;

                            if (String.IsNullOrEmpty(sheetName)) sheetName = viewModel.DefaultSortSubData.SheetName;
                            if (String.IsNullOrEmpty(initialSheetNumber)) initialSheetNumber = viewModel.DefaultSortSubData.InitialSheetNumber;

                            // Reset before each row because the helper writes both outputs again.
                            selSheetNumberPrefix = "";

                            GetNumberAndLetterFromInitialNumber(initialSheetNumber, ref letter, ref selSheetNumberPrefix);

                            if (prSheetName.AsValueString().Equals(sheetName) && prSheetNumberPrefix.Equals(selSheetNumberPrefix)
                       && isTemplateMatched)
                            {
                                viewSheets.Add(vs);
                                break;
                            }
                        }
                    }


                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }

            }
            return viewSheets;

        }
        public static List<DetailsGrid> GenerateSheetsAndInsertDetails(Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel, List<ViewDraftingModel> notFittedDetails)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GenerateSheetsAndInsertDetails)}");
            // A copy of the rows, so later changes to the view model's collection do not affect
            // this pass.
            var sortSubRows = new List<SortSubSortRowDataModel>(settingsViewModel.SortSubSortRows);
            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();
            // An empty detail list returns at once, so no sheets are created.
            if (!details.Any()) return detailsGrids;

            if (sortSubRows.Any())
            {
                List<ViewDraftingModel> csvDetails = new List<ViewDraftingModel>();
                foreach (var sortDataModel in sortSubRows)
                {
                    // A row takes the details whose ViewSort and ViewSubsort equal its Sort and
                    // SubSort exactly; each row gets its own sheets named after it.
                    var csvFilteredDetails = details.Where(detail => String.Compare(detail.ViewSort, sortDataModel.Sort, false) == 0
                       && String.Compare(detail.ViewSubsort, sortDataModel.SubSort, false) == 0);

                    if (!csvFilteredDetails.Any()) continue;
                    // The row's details are copied into a new list, which the sheet creation then
                    // consumes without touching details.
                    List<ViewDraftingModel> filteredDetails = csvFilteredDetails.ToList();


                    csvDetails.AddRange(filteredDetails);
                    detailsGrids.AddRange(GenerateSheetsAndInsertDetailsFollowingGroupSort(doc, filteredDetails, settingsViewModel, notFittedDetails, sortDataModel));
                }

                // Details claimed by no row are placed on sheets named after the default row;
                // ViewDraftingModelComparer decides equality here.
                var sortDetailOthers = details.Except(csvDetails, new ViewDraftingModelComparer()).ToList();
                if (details.Any())
                    detailsGrids.AddRange(GenerateSheetsAndInsertDetailsFollowingGroupSort(doc, sortDetailOthers, settingsViewModel, notFittedDetails));

            }
            else
            {
                // Without rows the caller's list is passed through and may be emptied as details
                // are placed.
                detailsGrids.AddRange(GenerateSheetsAndInsertDetailsFollowingGroupSort(doc, details, settingsViewModel, notFittedDetails));
            }
            return detailsGrids;
        }

        private static List<DetailsGrid> GenerateSheetsAndInsertDetailsFollowingGroupSort(Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel, List<ViewDraftingModel> notFittedDetails, SortSubSortRowDataModel sortDataModel = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GenerateSheetsAndInsertDetailsFollowingGroupSort)}");
            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();

            // With grouping on, each subsort group gets sheets of its own, so details of different
            // groups never share a newly created sheet.
            bool groupDetailsBySort = settingsViewModel.GroupDetailsBySort;
            if (groupDetailsBySort)
            {

                // The bubble view model is used only to split the details into ViewDraftingGroups
                // by sort and then subsort.
                EditDetailBubbleViewModel unassignedDetails = new EditDetailBubbleViewModel(doc, details, settingsViewModel.SelReferenceProject);
                List<ViewDraftingSortGroup> viewDraftingSortGroups = new List<ViewDraftingSortGroup>(unassignedDetails.ViewDraftingGroups.ToList());

                //sort groupsort
                foreach (ViewDraftingSortGroup itemSort in viewDraftingSortGroups)
                {
                    foreach (ViewDraftingSubsortGroup itemSubSort in itemSort.ViewDraftingSubsorts)
                    {
                        // Copied so that placing details consumes this copy, not the group's
                        // collection.
                        List<ViewDraftingModel> itemDrafting = new List<ViewDraftingModel>(itemSubSort.DraftingViews.ToList());
                        detailsGrids.AddRange(CreateSheetsAndInsertDetails(doc, itemDrafting, settingsViewModel, notFittedDetails, sortDataModel));
                    }

                }


            }
            else
            {
                // Without grouping, all details fill sheets in the order given, which after
                // SortDetailsByDescendingDiagonalLength is largest first.
                detailsGrids.AddRange(CreateSheetsAndInsertDetails(doc, details, settingsViewModel, notFittedDetails, sortDataModel));

            }

            return detailsGrids;
        }
        public static List<DetailsGrid> InsertDetailsToExistingSheets(Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel, List<ViewSheet> existingSheets)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(InsertDetailsToExistingSheets)}");
            // existingSheets is the caller's list and is changed here: sheets claimed by a row are
            // removed from it.
            var sortSubRows = new List<SortSubSortRowDataModel>(settingsViewModel.SortSubSortRows);
            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();
            if (sortSubRows.Any())
            {
                List<ViewDraftingModel> filteredDetails = new List<ViewDraftingModel>();
                List<ViewDraftingModel> detailsTobeCreated = new List<ViewDraftingModel>();

                // For each row, the first existing sheet whose name and number prefix match the
                // row (or the default row for empty fields) is claimed for that row's details.
                foreach (var sortDataModel in sortSubRows)
                {
                    String sheetName = settingsViewModel.DefaultSortSubData.SheetName;
                    string sheetInitialNumber = settingsViewModel.DefaultSortSubData.InitialSheetNumber;
                    if (!String.IsNullOrEmpty(sortDataModel.SheetName)) sheetName = sortDataModel.SheetName;
                    if (!String.IsNullOrEmpty(sortDataModel.InitialSheetNumber)) sheetInitialNumber = sortDataModel.InitialSheetNumber;

                    List<ViewSheet> filteredExistingSheets = new List<ViewSheet>();
                    foreach (ViewSheet sheet in existingSheets)
                    {
                        string letter = "";
                        String sheetNumber = sheet.SheetNumber;
                        String sheetPrefix = "";
                        // Argument order puts the digits into sheetPrefix and the leading
                        // non-digit text into letter. For example, sheet "D-012" and initial
                        // "D-001" both give "D-" and match.
                        GetNumberAndLetterFromInitialNumber(sheetNumber, ref sheetPrefix, ref letter);

                        String initialLetter = "";
                        sheetPrefix = "";
                        GetNumberAndLetterFromInitialNumber(sheetInitialNumber, ref sheetPrefix, ref initialLetter);


                        if (sheet.Name.Equals(sheetName) && letter.Equals(initialLetter))
                        {
                            filteredExistingSheets.Add(sheet);
                            // Only one sheet per row is claimed.
                            break;
                        }
                    }


                    // The claimed sheet is removed before the detail check, so a row with no
                    // details still takes its sheet out of the leftover pool.
                    existingSheets.RemoveAll(vs => filteredExistingSheets.Contains(vs));


                    var sortFilteredDetails = details.Where(detail => String.Compare(detail.ViewSort, sortDataModel.Sort, false) == 0
                       && String.Compare(detail.ViewSubsort, sortDataModel.SubSort, false) == 0);
                    if (!sortFilteredDetails.Any()) continue;

                    // With no matching sheet, the row's details are set aside and left out of the
                    // leftover pass; they are not placed here.
                    if (!filteredExistingSheets.Any()) { detailsTobeCreated.AddRange(sortFilteredDetails.ToList()); }
                    else
                    {
                        List<ViewDraftingModel> tobeCreated = sortFilteredDetails.ToList();
                        filteredDetails.AddRange(tobeCreated);
                        // Details for this row go only onto the sheet that was claimed for it.
                        detailsGrids.AddRange(InsertDetailsToExistingSheetsFollowingGroupSort(doc, tobeCreated, settingsViewModel, filteredExistingSheets, sortDataModel));
                    }
                }


                // Leftovers are the details claimed by no row, whether placed or set aside; they
                // go onto the sheets no row claimed.
                var sortDetailOthers = details.Except(filteredDetails, new ViewDraftingModelComparer()).ToList();
                sortDetailOthers = sortDetailOthers.Except(detailsTobeCreated, new ViewDraftingModelComparer()).ToList();

                if (details.Any())
                    detailsGrids.AddRange(InsertDetailsToExistingSheetsFollowingGroupSort(doc, sortDetailOthers, settingsViewModel, existingSheets));

            }
            else
            {
                // Without rows, every detail may go onto any of the existing sheets.
                detailsGrids.AddRange(InsertDetailsToExistingSheetsFollowingGroupSort(doc, details, settingsViewModel, existingSheets));
            }
            return detailsGrids;
        }

        private static List<DetailsGrid> InsertDetailsToExistingSheetsFollowingGroupSort(Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel, List<ViewSheet> existingSheets, SortSubSortRowDataModel sortDataModel = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(InsertDetailsToExistingSheetsFollowingGroupSort)}");
            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();
            // With grouping on, the sort and subsort groups are passed on so that only sheets
            // already holding details of that same group are filled.
            bool groupDetailsBySort = settingsViewModel.GroupDetailsBySort;

            if (groupDetailsBySort)
            {

                EditDetailBubbleViewModel unassignedDetails = new EditDetailBubbleViewModel(doc, details, settingsViewModel.SelReferenceProject);
                List<ViewDraftingSortGroup> viewDraftingSortGroups = new List<ViewDraftingSortGroup>(unassignedDetails.ViewDraftingGroups.ToList());

                //sort groupsort
                foreach (ViewDraftingSortGroup itemSort in viewDraftingSortGroups)
                {
                    foreach (ViewDraftingSubsortGroup itemSubSort in itemSort.ViewDraftingSubsorts)
                    {
                        List<ViewDraftingModel> itemDrafting = new List<ViewDraftingModel>(itemSubSort.DraftingViews.ToList());
                        // Each subsort group gets a fresh pass over all remaining existing sheets.
                        detailsGrids.AddRange(CheckSheetsAndInsertDetails(doc, itemDrafting, settingsViewModel, existingSheets, sortDataModel, itemSort, itemSubSort));
                    }

                }

            }
            else
            {
                // Without grouping, no sort or subsort constraint applies to the sheets.
                detailsGrids.AddRange(CheckSheetsAndInsertDetails(doc, details, settingsViewModel, existingSheets, sortDataModel, null, null));

            }

            return detailsGrids;
        }
        private static List<DetailsGrid> CheckSheetsAndInsertDetails(Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel, List<ViewSheet> existingSheets, SortSubSortRowDataModel sortDataModel = null, ViewDraftingSortGroup groupSort = null, ViewDraftingSubsortGroup groupSubsort = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CheckSheetsAndInsertDetails)}");

            // Sheets are tried in list order, and each accepted sheet is filled first-fit; placed
            // details are removed from details.
            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();
            foreach (ViewSheet vs in existingSheets)
            {
                // Stops as soon as every detail has been placed.
                if (!details.Any()) return detailsGrids;
                if(groupSort != null && groupSubsort != null)
                {
                    // Check all existing details have same sort and subsort.
                    if (!DoesSheetHaveAllDetailsMatchSortSubsort(doc, vs, groupSort, groupSubsort)) continue;

                }
                // Assign sheet name according to sort and subsort
                if (sortDataModel != null)
                {
                    string sheetName = settingsViewModel.DefaultSortSubData.SheetName;
                    string initialSheetNumber = settingsViewModel.DefaultSortSubData.InitialSheetNumber;

                    if (!String.IsNullOrEmpty(sortDataModel.SheetName)) sheetName = sortDataModel.SheetName;
                    if (!String.IsNullOrEmpty(sortDataModel.InitialSheetNumber)) initialSheetNumber = sortDataModel.InitialSheetNumber;

                    // A row-bound pass uses only sheets whose name matches exactly and whose
                    // number has the same non-digit prefix.
                    if(String.Compare(vs.Name, sheetName, false) != 0 || !DoesSheetNumberPrefixMatch(vs,initialSheetNumber))
                    {
                        continue;
                    }
                }

               

                    // The grid is seeded with the sheet's current viewports so new details avoid
                    // the space they occupy.
                    var viewPorts = GetViewPorts(doc, vs);

                // A grid is recorded for every accepted sheet, even if nothing new fits on it.
                DetailsGrid detailsGrid = new DetailsGrid(doc, vs, settingsViewModel, viewPorts);
                    detailsGrids.Add(detailsGrid);

                    InsertDetailsIntoGrid(detailsGrid, details);
                
            }
            return detailsGrids;
        }
        private static bool DoesSheetNumberPrefixMatch(ViewSheet vs, string defaultSheetNumber)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(DoesSheetNumberPrefixMatch)}");
            // Only the non-digit leading part is compared; the digits are ignored. For example,
            // initial "D-001" matches sheet "D-014" but not "E-014".
            bool isDoubleFormat = true;
            string letter = "";

            String prefixNumber = "";
            GetNumberAndLetterFromInitialNumber(defaultSheetNumber, ref prefixNumber, ref letter);

            string sheetLetter = "";
            prefixNumber = "";
            String sheetNumber = vs.SheetNumber;
            // Both calls receive the digits in prefixNumber and the leading text in the letter
            // variables.
            GetNumberAndLetterFromInitialNumber(sheetNumber, ref prefixNumber, ref sheetLetter);
            if (String.Compare(sheetLetter, letter, false) != 0) isDoubleFormat = false;
            return isDoubleFormat;

        }

        private static void InsertDetailsIntoGrid(DetailsGrid detailsGrid, List<ViewDraftingModel> details)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(InsertDetailsIntoGrid)}");
            // First-fit placement. Each detail is tried at every cell in row-major order, and the
            // first cell where it fits is used.
            List<ViewDraftingModel> insertedDetail = new List<ViewDraftingModel>();
            foreach (ViewDraftingModel detail in details)
            {
                bool go = false;
                // Rows run from 0 to GetLength(0) - 1; once go is set, the remaining cells for
                // this detail are skipped.
                for (int rowIndex = 0; rowIndex <= detailsGrid.matrixGrid.GetLength(0) - 1; rowIndex = checked(rowIndex + 1))
                {
                    if (go)
                    {
                        break;
                    }

                    for (int columnIndex = 0; columnIndex <= checked(detailsGrid.matrixGrid.GetLength(1) - 1); columnIndex = checked(columnIndex + 1))
                    {
                        if (go)
                        {
                            break;
                        }

                        // Cells already marked Full are skipped without a fit test.
                        if (detailsGrid.matrixGrid[rowIndex, columnIndex] == CellStatus.Full)
                        {
                            continue;
                        }
                        // The grid reads the candidate from CurrentDetailProperty during
                        // DoesDetailFits and InsertDetails, so it is set before the test and
                        // cleared after each probe.
                        detailsGrid.CurrentDetailProperty = detail.ViewDrafting;
                        if (detailsGrid.DoesDetailFits(rowIndex, columnIndex))
                        {
                            detailsGrid.InsertDetails(rowIndex, columnIndex, detail);
                            insertedDetail.Add(detail);
                            go = true;
                        }
                        detailsGrid.CurrentDetailProperty = null;
                    }
                }

            }
            // Placed details are removed only after the loop, because removing them from details
            // while enumerating it would throw InvalidOperationException. Details that fit nowhere
            // stay in the list for the caller.
            if (insertedDetail.Any())
            {
                foreach (var itemInsertedDetail in insertedDetail)
                {
                    details.Remove(itemInsertedDetail);
                }
            }
        }
        private static bool DoesSheetHaveAllDetailsMatchSortSubsort(Document doc, ViewSheet vs, ViewDraftingSortGroup groupSort, ViewDraftingSubsortGroup groupSubsort)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(DoesSheetHaveAllDetailsMatchSortSubsort)}");
            bool isMatch = true;
            // Reads the View Sort and View Subsort parameters of each view placed on the sheet; a
            // missing parameter counts as the empty string.
            List<ViewDraftingModel> existingDetails = GetExistingDetails(doc, new List<ViewSheet>() { vs });

            foreach (ViewDraftingModel existingDetail in existingDetails)
            {
                string existingSort = "";
                string existingSubSort = "";

                Parameter prExistingSort = existingDetail.ViewDrafting.LookupParameter("View Sort");
                if (prExistingSort != null) existingSort = prExistingSort.AsValueString();
                Parameter prExistingSubSort = existingDetail.ViewDrafting.LookupParameter("View Subsort");
                if (prExistingSubSort != null) existingSubSort = prExistingSubSort.AsValueString();

                // The first mismatch fails the sheet; a sheet with no placed views matches.
                if(String.Compare(existingSort, groupSort.Name, false) != 0 ||
                    String.Compare(existingSubSort, groupSubsort.Name, false) != 0)
                {
                    isMatch = false;
                    break;
                }
            }
            return isMatch;
        }

        public static void RemoveUnusedDetailsFromDetailSheets(Document doc, List<ViewDraftingModel> details, List<ViewSheet> existingSheets)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(RemoveUnusedDetailsFromDetailSheets)}");
            // Viewports showing views that are no longer among details are deleted;
            // ViewDraftingModelComparer decides equality.
            List<ViewDraftingModel> existingDetails = GetExistingDetails(doc, existingSheets);
            List<ViewDraftingModel> unusedDetails = existingDetails.Except(details, new ViewDraftingModelComparer()).ToList();
            if (!unusedDetails.Any()) return;
            // All deletions share one transaction, which still commits when individual viewports
            // fail.
            using (Transaction transaction = new Transaction(doc, "Delete unused details"))
            {
                transaction.Start();
                foreach (ViewSheet vs in existingSheets)
                {
                    var viewPorts = GetViewPorts(doc, vs);
                    foreach (var viewPort in viewPorts)
                    {
                        try
                        {
                            Element dv = doc.GetElement(viewPort.ViewId);
                            // Placed views that are not drafting views make this cast throw; the
                            // failure is logged and the viewport stays.
                            if (dv != null && unusedDetails.Contains(new ViewDraftingModel((ViewDrafting)dv), new ViewDraftingModelComparer()))
                                doc.Delete(viewPort.Id);
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }
                }
                transaction.Commit();

            }
        }

        public static List<Viewport> GetViewPortsInSheets(Document doc, List<ViewSheet> existingSheets, List<AnnotationSymbol> bubbles = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetViewPortsInSheets)}");
            // Returns the viewports on the given sheets; with bubbles given, those whose view is
            // named by some bubble's DetailID are dropped.
            List<Viewport> viewPorts = new List<Viewport>();
            foreach (ViewSheet vs in existingSheets)
                viewPorts.AddRange(GetViewPorts(doc, vs));

            if (bubbles == null) return viewPorts;
            List<Viewport> viewPortsToBeDeleted = new List<Viewport>();
            foreach (var viewport in viewPorts)
            {
                var prDetail = viewport.LookupParameter("View Name");
                if (prDetail == null) continue;
                // For example, with viewports for D-1 and D-2 and one bubble whose DetailID is
                // "D-1", only the D-2 viewport is returned.
                var hasDetail = bubbles.Where(bb => String.Compare(bb.LookupParameter(DetailSettingTools.ParameterNameOfDetailId)?.AsValueString(), prDetail.AsValueString(), false) == 0).ToList();
                if (!hasDetail.Any()) continue;
                viewPortsToBeDeleted.Add(viewport);

            }
            // cleanup viewports which are in processing
            if (viewPortsToBeDeleted.Any())
                viewPorts.RemoveAll(vp => viewPortsToBeDeleted.Contains(vp));

            return viewPorts;

        }

        public static List<ViewDraftingModel> GetExistingDetails(Document doc, List<ViewSheet> existingSheets)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetExistingDetails)}");
            // One model per viewport on the given sheets, built from the view each viewport shows.
            List<Viewport> viewports = new List<Viewport>();
            List<ViewDraftingModel> details = new List<ViewDraftingModel>();
            foreach (var vs in existingSheets)
                viewports.AddRange(GetViewPorts(doc, vs));

            foreach (var viewport in viewports)
            {
                try
                {
                    Element dv = doc.GetElement(viewport.ViewId);
                    if (dv != null)
                        details.Add(new ViewDraftingModel((ViewDrafting)dv));
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
            return details;
        }

        public static List<ViewDraftingModel> GetExistingDetails(Document doc, List<Viewport> viewPorts, bool getErrorDetails = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetExistingDetails)}");
            List<ViewDraftingModel> details = new List<ViewDraftingModel>();

            foreach (var viewport in viewPorts)
            {
                try
                {
                    // Without getErrorDetails this works like the sheet-based overload, starting
                    // from viewports.
                    if (!getErrorDetails)
                    {
                        Element dv = doc.GetElement(viewport.ViewId);
                        if (dv != null)
                            details.Add(new ViewDraftingModel((ViewDrafting)dv));
                    }
                    else
                    {
                        // Error mode builds placeholder models flagged HasErrors and does not
                        // cast, so any view type is accepted.
                        ViewDraftingModel vdErr = new ViewDraftingModel();
                        vdErr.HasErrors = true;
                        var prVdErrName = viewport.LookupParameter("View Name");
                        String vdErrName = "";
                        // A viewport lacking the View Name parameter is reported under
                        // InvalidViewName.
                        if (prVdErrName == null)
                            vdErrName = DetailSettingTools.InvalidViewName;
                        else
                        {
                            vdErrName = prVdErrName.AsValueString();
                        }

                        var viewDrafting = doc.GetElement(viewport.ViewId);
                        if (viewDrafting != null)
                        {
                            // Sort values are filled only when the viewport's view still resolves.
                            vdErr.ViewSort = ProjectTools.GetSortOfViewBySortType(viewDrafting, SortType.ViewSort);
                            vdErr.ViewSubsort = ProjectTools.GetSortOfViewBySortType(viewDrafting, SortType.ViewSubsort);
                        }
                            
                        vdErr.ViewDraftingName = vdErrName;
                        details.Add(vdErr);

                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
            return details;
        }
        public static bool AreNewDetailsAdded(Document doc, List<ViewDraftingModel> details, List<ViewSheet> existingSheets)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(AreNewDetailsAdded)}");
            bool success = false;
            List<ViewDraftingModel> existingDetails = DetailSettingTools.GetExistingDetails(doc, existingSheets);

            // True when at least one detail is not already shown on the given sheets, compared
            // with ViewDraftingModelComparer.
            var newViews = details.Except(existingDetails, new ViewDraftingModelComparer());
            if (newViews.Any()) success = true;
            return success;

        }

        public static ViewSheet CreateSheet(Document doc, ElementId titleBlockId, string name, string initialNumber, string sort, string subsort)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CreateSheet)}");
            ViewSheet sheet = null;
            // The number is chosen before the transaction, as the first unused number counting up
            // from initialNumber.
            string sheetNumber = GetNewSheetNumber(doc, initialNumber);

            using (Transaction transaction = new Transaction(doc, "Create new detail sheet"))
            {
                transaction.Start();
                // A failure after ViewSheet.Create is logged and the transaction still commits, so
                // a sheet may come back without the intended name or number; if Create throws,
                // null is returned.
                try
                {
                    sheet = ViewSheet.Create(doc, titleBlockId);
                    sheet.Name = name;
                    sheet.SheetNumber = sheetNumber;

                    // Sheet Sort and Sheet Subsort are set only when the sheet has those
                    // parameters.
                    Parameter sortSheetVar = sheet.LookupParameter("Sheet Sort");
                    if (sortSheetVar != null)
                        sortSheetVar.Set(sort);

                    Parameter subsortSheetVar = sheet.LookupParameter("Sheet Subsort");
                    if (subsortSheetVar != null)
                        subsortSheetVar.Set(subsort);

                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
                transaction.Commit();
            }
            return sheet;
        }

        private static List<DetailsGrid> CreateSheetsAndInsertDetails(Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel, List<ViewDraftingModel> nonFittedDetails, SortSubSortRowDataModel sortDataModel = null) {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CreateSheetsAndInsertDetails)}");
            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();

                // Creates one sheet per pass until the list is empty: unfittable details are moved
                // out first, then the rest are placed first-fit.
                while (details.Any())
                {
                    String sheetName = settingsViewModel.DefaultSortSubData.SheetName;
                    String initialSheetNumber = settingsViewModel.DefaultSortSubData.InitialSheetNumber;
                    // Re-read each pass, with the lot-job fallback to the project's first title
                    // block when the template is missing.
                    ElementId templateSheetId = settingsViewModel.SelTemplateSheet.Id;
                    HandleMissingTemplateSheetDuringLotJob(doc, settingsViewModel, ref templateSheetId);

                    // Sheet Sort and Sheet Subsort come from the default row even for a row-bound
                    // pass; only the name and initial number are taken from sortDataModel.
                    String sort = settingsViewModel.DefaultSortSubData.Sort;
                    String subSort = settingsViewModel.DefaultSortSubData.SubSort;
                    if (sortDataModel != null)
                    {
                        if (!String.IsNullOrEmpty(sortDataModel.SheetName)) sheetName = sortDataModel.SheetName;
                        if (!String.IsNullOrEmpty(sortDataModel.InitialSheetNumber)) initialSheetNumber = sortDataModel.InitialSheetNumber;
                    }

                    ViewSheet vs = CreateSheet(
                        doc,
                        templateSheetId,
                        sheetName,
                        initialSheetNumber,
                        sort,
                        subSort);
                    // A failed sheet creation ends the loop, leaving any remaining details
                    // unplaced.
                    if (vs == null) break;

                    DetailsGrid detailsGrid = new DetailsGrid(doc, vs, settingsViewModel);
                    detailsGrids.Add(detailsGrid);


                    // Details that do not fit even at the top-left cell of an empty sheet move to
                    // nonFittedDetails, so they are not carried into every new sheet.
                    RemoveNonFittingDetailsFromGrid(detailsGrid, details, nonFittedDetails);

                    InsertDetailsIntoGrid(detailsGrid, details);

                    var vps = GetViewPorts(doc, vs);
                    // A sheet that received no viewport is deleted again in its own transaction.
                    if (!vps.Any())
                    {
                        using (Transaction transaction = new Transaction(doc, "Clean up blank sheet"))
                        {
                            transaction.Start();
                            doc.Delete(vs.Id);
                            transaction.Commit();
                        }
                    }
                }
            
            return detailsGrids;
        }
        private static void RemoveNonFittingDetailsFromGrid(DetailsGrid detailsGrid, List<ViewDraftingModel> details, List<ViewDraftingModel> notFittedDetails)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(RemoveNonFittingDetailsFromGrid)}");
            // Each detail is probed at cell (0, 0) of the fresh grid; failures are appended to
            // notFittedDetails.
            foreach (ViewDraftingModel detail in details)
            {
                detailsGrid.CurrentDetailProperty = detail.ViewDrafting;
                if (!detailsGrid.DoesDetailFits(0, 0)) notFittedDetails.Add(detail);
                detailsGrid.CurrentDetailProperty = null;
            }

            // Removal is deferred until after the loop. It removes every entry of
            // notFittedDetails, including those from earlier calls, which are simply absent from
            // details.
            if (notFittedDetails.Any())
            {
                foreach (ViewDraftingModel itemnotFitted in notFittedDetails)
                {
                    details.Remove(itemnotFitted);
                }
            }
        }

        public static List<ViewDraftingModel> SortDetailsByDescendingDiagonalLength(Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(SortDetailsByDescendingDiagonalLength)}");
            // Ranks details by the size of their viewport outline by placing them all on a
            // temporary sheet. Details that cannot be placed drop out of the result, which holds
            // new model instances.
            List<ViewDraftingModel> sortedDetails;
            List<ViewDraftingModel> viewDraftings = new List<ViewDraftingModel>();
            ElementId templateSheetId = settingsViewModel.SelTemplateSheet.Id;
            HandleMissingTemplateSheetDuringLotJob(doc, settingsViewModel, ref templateSheetId);
            // The temporary sheet uses the default row's initial number and takes the next free
            // number, which is released when the sheet is deleted.
            ViewSheet vs = CreateSheet(
                doc,
                templateSheetId,
                "GarbeRen.TemporarySheet",
                settingsViewModel.DefaultSortSubData.InitialSheetNumber,
                settingsViewModel.DefaultSortSubData.Sort,
                settingsViewModel.DefaultSortSubData.SubSort);
            // If the temporary sheet cannot be created, an empty list is returned, so
            // CollectDetails sees every detail as unassigned.
            if(vs == null) sortedDetails =viewDraftings; else { 
                XYZ point = new XYZ();
                List<Viewport> viewports = new List<Viewport>();

                using (Transaction transaction = new Transaction(doc, "Insert temporary details"))
                {
                    transaction.Start();
                    foreach (ViewDraftingModel itemDetail in details)
                    {
                        try
                        {
                            // Every viewport goes at the origin; only the size of its outline
                            // matters.
                            Viewport viewport = Viewport.Create(doc, vs.Id, itemDetail.ViewDrafting.Id, point);
                            if (viewport != null)
                                viewports.Add(viewport);
                            else
                            {
                                // A null viewport marks the input model itself as empty, which
                                // CollectDetails later reports.
                                itemDetail.IsEmpty = true;
                            }

                        }
                        catch (Exception ex)
                        {
                            // A detail whose viewport cannot be created is logged and left out of
                            // the result; already-placed views are among those.
                            Logger.LogWarning(ex);
                        }
                    }
                    transaction.Commit();
                }

                IEnumerable<Viewport> vpc = viewports.Where(vp => vp != null);
                // Sorts by the diagonal of each viewport's box outline, largest first; for
                // example, outlines with diagonals 0.8 and 0.3 give that order.
                IEnumerable<Element> detailsSortedByScale = vpc.Select(vp => new { vp, bo = vp.GetBoxOutline() })
                                                        .OrderByDescending(a => a.bo.GetDiagonalLength())
                                                        .Select(a => doc.GetElement(a.vp.ViewId));
                List<ViewDrafting> vdSorted = new List<ViewDrafting>(detailsSortedByScale.Cast<ViewDrafting>().ToList().ToList());
                foreach (var vd in vdSorted)
                    viewDraftings.Add(new ViewDraftingModel(vd));
                // Deleting the temporary sheet removes the placed viewports with it, leaving the
                // views free to be placed again.
                using (Transaction transaction = new Transaction(doc, "Clean up temporary sheet"))
                {
                    transaction.Start();
                    doc.Delete(vs.Id);
                    transaction.Commit();
                }

                sortedDetails = viewDraftings;
            }
            

            return sortedDetails;
        }

        public static ElementId HandleMissingTemplateSheetDuringLotJob(Document doc, DetailSettingsViewModel settingsViewModel, ref ElementId selTemplateSheetElementId)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(HandleMissingTemplateSheetDuringLotJob)}");
            // Handle the missing template sheet in current project when running lot job
            List<FamilySymbol> titleBlocks = ProjectTools.GetTitleBlocks(doc);
            var titleBlock = titleBlocks.Where(ts => String.Compare(ts.FamilyName, settingsViewModel.SelTemplateSheet.FamilyName, false) == 0
                && String.Compare(ts.Name, settingsViewModel.SelTemplateSheet.Name, false) == 0);
            // Only when none exists is the id replaced, with that of the project's first title
            // block; a doc without title blocks makes FirstOrDefault return null and .Id throw.
            // With a match, the id passed in is kept unchanged.
            if (!titleBlock.Any())
                selTemplateSheetElementId = titleBlocks.FirstOrDefault().Id;

            return selTemplateSheetElementId;
        }

        public static ElementId HandleMissingViewportTitleDuringLotJob(Document doc, DetailSettingsViewModel settingsViewModel, ref ElementId selViewportTitleElementId)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(HandleMissingViewportTitleDuringLotJob)}");
            // Handle the missing viewport title in current project when running lot job
            List<ElementType> viewTitles = ProjectTools.GetViewTitles(doc);
            var viewTitle = viewTitles.Where(vt => String.Compare(vt.Name, settingsViewModel.SelTemplateViewTitle.Name, false) == 0);
                // Without a same-named title type the first one in the project is used; an empty
                // list makes .Id throw on null.
                if (!viewTitle.Any())
                    selViewportTitleElementId = viewTitles.FirstOrDefault().Id;

            return selViewportTitleElementId;
        }
        private static string GetNewSheetNumber(Document doc, string initialNumber)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetNewSheetNumber)}");
            // Counts up from initialNumber until a number is free. For example, "D-001" with D-001
            // and D-002 taken tries D-001, D-002, then returns D-003.
            string newSheetNumber = "";

            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector.OfClass(typeof(ViewSheet));

            string number = "";
            string letter = "";

            // Splits into leading text and trailing digits; any text after the last digit is
            // dropped.
            GetNumberAndLetterFromInitialNumber(initialNumber, ref number, ref letter);

            int _index = 0;
            bool final = false;

            while (!final)
            {
                 
                string indexToString = "";
                int _intNumber = 0;

                // The digits are padded back to their original width with the "D" format, so 012 +
                // 1 gives "013", and 999 + 1 gives "1000".
                if (int.TryParse(number, out _intNumber))
                {
                    _intNumber += _index;
                    indexToString = _intNumber.ToString("D" + Convert.ToString(number.Length));
                }
                else
                {
                    // With no parsable digits the first candidate is the bare prefix; for "D-" the
                    // passes try "D-", then "D-2", since index 1 is added to the substituted "1".
                    number = "1";
                }

                newSheetNumber = letter + indexToString;


                IEnumerable<ViewSheet> vsC = collector.Select(vs => (ViewSheet)vs);
                // The comparison against existing sheet numbers ignores case.
                IEnumerable<ViewSheet> matchingSheets = vsC.Where(vs => String.Compare(vs.SheetNumber.ToLower(), newSheetNumber.ToLower()) == 0);
                if (!matchingSheets.Any()) { final = true; }
                _index += 1;

            }



            return newSheetNumber;
        }
        private static void GetNumberAndLetterFromInitialNumber(string initialNumber, ref string number, ref string letter)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetNumberAndLetterFromInitialNumber)}");
            // Both outputs are cleared first, so earlier values never leak through.
            number = "";
            letter = "";

            int i = initialNumber.Length - 1;
            // Trailing non-digits are skipped, so "A101b" gives number "101" and letter "A", and
            // the "b" is lost.
            while (i >= 0 && !char.IsDigit(initialNumber[i]))
                i--;
            // Parse continuous trailing digits and preserve leading zeros.
            while (i >= 0 && char.IsDigit(initialNumber[i]))
            {
                number = initialNumber[i] + number;
                i--;
            }
            // Everything before the digit run becomes letter. For example, "A-101" gives "A-";
            // "ABC" and "" leave both outputs empty.
            if (i >= 0)
                letter = initialNumber.Substring(0, i + 1);
        }

        public static void AnnotateSheetNumbersForDetailBubbles(Document sourceDoc, Document destinationDoc, List<DetailsGrid> detailsGrids, List<ViewDraftingModel> details)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(AnnotateSheetNumbersForDetailBubbles)}");
            List<Viewport> viewports;
            // The bubbles live in sourceDoc, so the transaction opens there while the viewports'
            // views are resolved in destinationDoc.
            using (Transaction transaction = new Transaction(sourceDoc, "Update Detail Bubbles"))
            {
                transaction.Start();

                // Viewports from every grid built in this run, whether on new or existing sheets.
                viewports = detailsGrids.SelectMany(obj => obj.viewPorts).ToList();
                foreach (var detail in details)
                {
                    foreach (DetailBubbleModel item in detail.DetailBubbles)
                    {
                        try
                        {
                            AnnotationSymbol bubble = item.AnnoSym;

                            Parameter prDetailNumberBubble = bubble.LookupParameter(DetailSettingTools.ParameterNameOfDetailId);
                            Parameter prSheetNumberBubble = bubble.LookupParameter(DetailSettingTools.ParameterNameOfSheetNumber);
                            Parameter prViewPortNumberBubble = bubble.LookupParameter(DetailSettingTools.ParameterNameOfViewPortNumber);

                            // Bubbles lacking any of the three parameters are left unchanged.
                            if (prDetailNumberBubble != null && prSheetNumberBubble != null && prViewPortNumberBubble != null)
                            {
                                string detailIdentifier = prDetailNumberBubble.AsValueString();
                                // Picks the first viewport whose view name equals the bubble's
                                // DetailID exactly.
                                var viewportsFiltered = viewports.Where(vp => String.Compare(destinationDoc.GetElement(vp.ViewId).Name, detailIdentifier, false) == 0);

                                var viewport = viewportsFiltered.FirstOrDefault();
                                // With no matching viewport, FirstOrDefault gives null and this
                                // call throws; the catch logs it and the bubble keeps its old
                                // values.
                                Parameter prDetailViewPort = viewport.LookupParameter("Detail Number");
                                Parameter prSheetViewPort = viewport.LookupParameter("Sheet Number");
                                if (prDetailViewPort != null && prSheetViewPort != null)
                                {
                                    prSheetNumberBubble.Set(prSheetViewPort.AsValueString());
                                    prViewPortNumberBubble.Set(prDetailViewPort.AsValueString());
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }
                }

                transaction.Commit();
            }

        }
        public static List<ViewDraftingModel> FilterUsedDetails(Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(FilterUsedDetails)}");
            List<ViewDraftingModel> trueUnassigned = new List<ViewDraftingModel>();
            // An empty list returns an empty result without creating the temporary sheet.
            if (!details.Any()) return trueUnassigned;
            ElementId templateSheetId = settingsViewModel.SelTemplateSheet.Id;
            HandleMissingTemplateSheetDuringLotJob(doc, settingsViewModel, ref templateSheetId);
            ViewSheet vs = CreateSheet(
                doc,
                templateSheetId,
                "GarbeRen.TemporarySheet",
                settingsViewModel.DefaultSortSubData.InitialSheetNumber,
                settingsViewModel.DefaultSortSubData.Sort,
                settingsViewModel.DefaultSortSubData.SubSort);

            // A failed temporary sheet returns null and leaves details untouched.
            if (vs == null) return null;

            XYZ point = new XYZ();
            List<ViewDraftingModel> viewDraftings = new List<ViewDraftingModel>();
            foreach (ViewDraftingModel detail in details)
            {
                // Views that cannot be added to the sheet, such as views already on another sheet,
                // are moved from details into the result.
                if (!Viewport.CanAddViewToSheet(doc, vs.Id, detail.ViewDrafting.Id))
                {
                    trueUnassigned.Add(detail);
                    viewDraftings.Add(detail);
                }

            }
            if (viewDraftings.Any())
            {
                foreach (ViewDraftingModel itemViewDrafting in viewDraftings)
                {
                    // Removal happens after the loop to avoid changing details while enumerating
                    // it. CollectDetails relies on this removal, not on the return value.
                    details.Remove(itemViewDrafting);
                }
            }
            // The temporary sheet was committed by CreateSheet, so it needs its own cleanup
            // transaction.
            using (Transaction transaction = new Transaction(doc, "Clean up temporary sheet"))
            {
                transaction.Start();
                doc.Delete(vs.Id);
                transaction.Commit();
            }

            return trueUnassigned;
        }

        public static List<Viewport> GetViewPorts(Document doc, ViewSheet sheet)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetViewPorts)}");
            List<Viewport> viewports = new List<Viewport>();
            // Viewport ids that no longer resolve to an element are skipped.
            ICollection<ElementId> viewportIds = sheet.GetAllViewports();
            if (!viewportIds.Any()) return viewports;

            foreach (ElementId vpId in viewportIds)
            {
                Viewport vp = (Viewport)doc.GetElement(vpId);
                if (vp != null) viewports.Add(vp);
            }
            return viewports;
        }

        public static void CleanupBlankDetailSheets(Document doc, List<ViewSheet> existingSheets)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CleanupBlankDetailSheets)}");
            // Remove Blank Sheets
            using (Transaction transaction = new Transaction(doc, "Delete blank detail sheets"))
            {
                transaction.Start();
                foreach (ViewSheet vs in existingSheets)
                {
                    var viewPorts = GetViewPorts(doc, vs);
                    if (!viewPorts.Any())
                        try
                        {
                            // A failing delete is logged and the other sheets are still processed.
                            doc.Delete(vs.Id);
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                }
                transaction.Commit();

            }

        }
        public static void UpdateDetailBubblesInformation(Document doc, List<AnnotationSymbol> bubbles, List<Viewport> existingViewPorts)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(UpdateDetailBubblesInformation)}");
            // Syncs bubbles with the sheet and detail numbers of viewports already placed, then
            // removes matched viewports and processed bubbles from the caller's lists so later
            // steps see only the rest.
            List<AnnotationSymbol> viewPortRemovedBubbles = new List<AnnotationSymbol>();
            List<AnnotationSymbol> errorBubbles = new List<AnnotationSymbol>();
            List<Viewport> removedViewPorts = new List<Viewport>();
            foreach (var viewport in existingViewPorts)
            {

                Parameter prDetail = viewport.LookupParameter("View Name");
                Parameter prDetailNumber = viewport.LookupParameter("Detail Number");
                Parameter prSheetNumber = viewport.LookupParameter("Sheet Number");
                // Viewports lacking any of the three parameters are left in the list.
                if (prDetail == null || prDetailNumber == null || prSheetNumber == null) continue;
                // Bubbles are matched by DetailID equal to the viewport's View Name. For example,
                // a viewport for "D-1" on sheet D-003 updates every bubble with DetailID "D-1".
                List<AnnotationSymbol> detailBubbles = bubbles.Where(bb => String.Compare(bb.LookupParameter(DetailSettingTools.ParameterNameOfDetailId)?.AsValueString(), prDetail.AsValueString(), false) == 0).ToList();
                if (!detailBubbles.Any()) continue;
                removedViewPorts.Add(viewport);
                // Each matched viewport gets its own transaction.
                using (Transaction transaction = new Transaction(doc, "Update bubbles"))
                {
                    transaction.Start();
                    foreach (AnnotationSymbol bb in detailBubbles)
                        UpdateDetailBubbleInformation(
                            prDetailNumber,
                            prSheetNumber,
                            bb,
                            viewPortRemovedBubbles,
                            errorBubbles);

                    transaction.Commit();
                }
            }

            // cleanup bubbles which are processed.
            if (viewPortRemovedBubbles.Any())
                bubbles.RemoveAll(bb => viewPortRemovedBubbles.Contains(bb));
            // Bubbles whose update threw are also removed, so they are not processed again later.
            if (errorBubbles.Any())
                bubbles.RemoveAll(bb => errorBubbles.Contains(bb));
            if (removedViewPorts.Any())
                existingViewPorts.RemoveAll(vp => removedViewPorts.Contains(vp));
        }

        private static void UpdateDetailBubbleInformation(Parameter prDetailNumber, Parameter prSheetNumber, AnnotationSymbol bubble, List<AnnotationSymbol> removedBubbles, List<AnnotationSymbol> errorBubbles)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(UpdateDetailBubbleInformation)}");
            Parameter prDetailNumberBubble = bubble.LookupParameter(DetailSettingTools.ParameterNameOfDetailId);
            Parameter prSheetNumberBubble = bubble.LookupParameter(DetailSettingTools.ParameterNameOfSheetNumber);
            Parameter prViewPortNumberBubble = bubble.LookupParameter(DetailSettingTools.ParameterNameOfViewPortNumber);
            // A bubble lacking one of its three parameters goes into neither list and stays with
            // the caller.
            if (!(prDetailNumberBubble != null && prSheetNumberBubble != null && prViewPortNumberBubble != null)) return;
            try
            {
                // Values are written only when they differ, so an up-to-date bubble is not
                // changed.
                if (String.Compare(prDetailNumber.AsValueString(), prViewPortNumberBubble.AsValueString(), false) != 0)
                    prViewPortNumberBubble.Set(prDetailNumber.AsValueString());
                if (String.Compare(prSheetNumber.AsValueString(), prSheetNumberBubble.AsValueString(), false) != 0)
                    prSheetNumberBubble.Set(prSheetNumber.AsValueString());
                // Counted as processed even when nothing changed.
                removedBubbles.Add(bubble);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                errorBubbles.Add(bubble);
            }

        }

        public static bool ImportDetails(Document doc, DetailSettingsViewModel viewModel, List<AnnotationSymbol> bubbles, Document linkDoc, ref List<ViewDrafting> closedViews, bool IsSolvingProcess = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(ImportDetails)}");
                // Views are resolved in linkDoc when given, otherwise in doc.
                List<ViewDraftingModel> details = GetDetailsFromSourceDocument(doc, bubbles, linkDoc);

            // Import Details under reference project OR Revit Link
            closedViews = new List<ViewDrafting>();
            bool hasError = false;
            if (!ImportDetailsFromRevitLink(doc, viewModel, details, closedViews, IsSolvingProcess))
                    hasError = true;
            // Returns true on failure, the inverse of ImportDetailsFromRevitLink's result.
            return hasError;
        }
        public static void CollectDetails(Document sourceDoc, Document destinationDoc, DetailSettingsViewModel viewModel, List<AnnotationSymbol> bubbles, bool isSolvingProcess = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CollectDetails)}");
            // Views are resolved in destinationDoc, which the imported views were copied into.
            List<ViewDraftingModel> details = new List<ViewDraftingModel>(DetailSettingTools.GetDetailsFromSourceDocument(destinationDoc, bubbles));

            // sortedDetails holds only details that could be placed, largest first.
            List<ViewDraftingModel> sortedDetails = DetailSettingTools.SortDetailsByDescendingDiagonalLength(destinationDoc, details, viewModel);
            // Details that could not go on the temporary sheet: already placed, empty, or
            // unresolved; these are reported at the end.
            var trueUnassigned = details.Except(sortedDetails, new ViewDraftingModelComparer()).ToList();
            List<ViewDraftingModel> notFittedDetails = new List<ViewDraftingModel>();
            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();
            List<ViewSheet> existingSheets = GetExistingDetailSheets(destinationDoc, viewModel);
            if (existingSheets.Any())
            {
                // Existing sheets first drop viewports of details no longer referenced, then take
                // any new details, then blank sheets are deleted.
                RemoveUnusedDetailsFromDetailSheets(destinationDoc, details, existingSheets);
                if (AreNewDetailsAdded(destinationDoc, sortedDetails, existingSheets))
                    detailsGrids.AddRange(InsertDetailsToExistingSheets(destinationDoc, sortedDetails, viewModel, existingSheets));
                CleanupBlankDetailSheets(destinationDoc, existingSheets);
            }

            // Drops the details that now sit on a sheet, including those just placed on existing
            // sheets, so only unplaced ones reach sheet generation.
            DetailSettingTools.FilterUsedDetails(destinationDoc, sortedDetails, viewModel);

            detailsGrids.AddRange(DetailSettingTools.GenerateSheetsAndInsertDetails(destinationDoc, sortedDetails, viewModel, notFittedDetails));

            // Bubbles of all details are updated using the viewports of both the existing and the
            // newly generated sheets.
            DetailSettingTools.AnnotateSheetNumbersForDetailBubbles(sourceDoc, destinationDoc, detailsGrids, details);

            // Template sheet parameters are applied to all detail sheets after generation, so new
            // sheets get them too.
            SetDetailSheetsParameters(destinationDoc, viewModel);

            if (notFittedDetails.Any())
            {
                // Details too large for an empty sheet are listed by name.
                String message = "The following details could not be inserted due to size mismatch:";
                foreach (ViewDraftingModel itemTrueUnassigned in notFittedDetails)
                {
                    message += "\r\n" + String.Format("- Detail Name: {0}", itemTrueUnassigned.ViewDraftingName);
                }

                if (isSolvingProcess)
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Error collecing details : " + message));
                else
                {
                    MessageBox.Show(message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }
            }

            bool isInvalidViewDifferenceFound = false;

            if (trueUnassigned.Any())
            {
                StringBuilder stringBuilderTrueUnassigned = new StringBuilder();
                // Empty details are reported first and taken out, so the remaining entries can be
                // reported as already placed.
                var emptyDetails = trueUnassigned.Where(vdm => vdm.IsEmpty).ToList();
                bool isEmptyDetailsFound = false;
                // Find empty details
                if (emptyDetails.Any())
                {
                    stringBuilderTrueUnassigned.AppendLine("The following details are empty:");
                    foreach (ViewDraftingModel itemTrueUnassigned in emptyDetails)
                    {
                        stringBuilderTrueUnassigned.AppendLine(String.Format("- Detail Name: {0}", itemTrueUnassigned.ViewDraftingName));
                        trueUnassigned.Remove(itemTrueUnassigned);
                    }
                    isEmptyDetailsFound = true;
                }

                bool isPlacedDetailsFound = false;
                if (trueUnassigned.Any())
                {
                    if (isEmptyDetailsFound)
                        stringBuilderTrueUnassigned.AppendLine();
                    stringBuilderTrueUnassigned.AppendLine("The following details are already placed on sheets:");

                }
                foreach (var trueUnassignedItem in trueUnassigned)
                {


                    // Entries named InvalidViewName are not listed by name; they raise the
                    // separate invalid-id message below.
                    if (String.Compare(trueUnassignedItem.ViewDraftingName, DetailSettingTools.InvalidViewName, false) == 0)
                        isInvalidViewDifferenceFound = true;
                    else
                    {
                        stringBuilderTrueUnassigned.AppendLine(String.Format("- Detail Name: {0}", trueUnassignedItem.ViewDraftingName));
                        isPlacedDetailsFound = true;
                    }
                }

                // The message goes out only if it listed at least one empty or placed detail.
                if ((isPlacedDetailsFound || isEmptyDetailsFound))
                    if (isSolvingProcess)
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Error collecing details : " + stringBuilderTrueUnassigned.ToString()));
                    else
                    {
                        MessageBox.Show(stringBuilderTrueUnassigned.ToString(), "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    }
            }

            if (isInvalidViewDifferenceFound)
            {
                String invalidViewMessage = "There are bubbles assigned invalid detail id.";
                if (isSolvingProcess)
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Error collecing details : " + invalidViewMessage));
                else
                {
                    MessageBox.Show(invalidViewMessage, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }
            }


            // In interactive runs the completion message follows any warnings shown above.
            if (!isSolvingProcess)
                MessageBox.Show(
                "The command has completed successfully.\r\nDetails have been collected and sheets have been generated according to the specified criteria.\r\n\r\nYou can now review the generated sheets and make any necessary adjustments."
                , "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
        }
        private static void SetDetailSheetsParameters(Document destinationDoc, DetailSettingsViewModel viewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(SetDetailSheetsParameters)}");
            // The template is resolved in destinationDoc with the lot-job fallback, then cast to
            // FamilySymbol.
            ElementId templateSheetId = viewModel.SelTemplateSheet.Id;
            HandleMissingTemplateSheetDuringLotJob(destinationDoc, viewModel, ref templateSheetId);
            FamilySymbol templateSheet = (FamilySymbol)destinationDoc.GetElement(templateSheetId);
            // Sheet parameter files are matched to the template by its UniqueId; only the first
            // matching file is used.
            List<TemplateSheetDetailsFile> templateSheetDetailsFiles = viewModel.TemplateSheetDetailsFiles.Where(tsdf=>String.Compare(templateSheet.UniqueId, tsdf.TemplateSheetUniqueId,false)==0).ToList();
            if (!templateSheetDetailsFiles.Any()) return;
            // Targets every detail sheet found by GetExistingDetailSheets, not only the sheets
            // created in this run.
            List<ViewSheet> existingSheets = GetExistingDetailSheets(destinationDoc, viewModel);
            if (!existingSheets.Any()) return;

            var categories = templateSheetDetailsFiles[0].TemplateSheetDetails;

            List<TemplateSheetDetailsEntry> parameters = categories.SelectMany(category => category.Entries).ToList();
            // One transaction per parameter entry, each writing that value to every detail sheet.
            foreach(TemplateSheetDetailsEntry parameter in parameters)
            {

                using (Transaction transaction = new Transaction(destinationDoc, "Update Sheet Parameters"))
                {
                    transaction.Start();
                    foreach (ViewSheet vs in existingSheets)
                    {
                        try
                        {
                            var prSheet = vs.LookupParameter(parameter.Name);
                            // A sheet without a parameter of that name makes this throw; the catch
                            // logs it and moves on to the next sheet.
                            prSheet.Set(parameter.Value);
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }
                    transaction.Commit();
                }
                
            }

        }

        public static String DefaultSheetNumber(String input)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(DefaultSheetNumber)}");
            // If it doesn't end with a number, append "-1"
            if (!Information.IsNumeric(Strings.Right(input, 1)))
            {
                // For example, "A" becomes "A-1", while "A5" is returned unchanged.
                input = input + "-1";
            }
            return input;
        }

        // Deletes any detail bubbles that aren't assigned to any details
        public static void RemoveUnusedDetailBubbles(Document doc)
        {
            // Only bubbles that have the DetailID parameter but a blank value are removed.
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(RemoveUnusedDetailBubbles)}");
            // Requests blank-id bubbles too, which are excluded by default.
            List<AnnotationSymbol> detailBubbles = GetDetailBubbles(doc, true);
            List<AnnotationSymbol> unusedBubbles = detailBubbles.Where(bb => String.IsNullOrEmpty(bb.LookupParameter(DetailSettingTools.ParameterNameOfDetailId)?.AsValueString())).ToList();
            if (unusedBubbles.Any())
            {
                ReviewDetailAssociationsViewModel detailAssociationsViewModel = new ReviewDetailAssociationsViewModel(doc, unusedBubbles, new List<Viewport>(), null);

                bool allSelected = true;
                // Deletion is handed to the review view model with every listed bubble selected.
                detailAssociationsViewModel.RemoveSelElements(allSelected);
            }
        }


        /// <summary>
        /// Opens and activates the destination .rvt in the project folder. If opening fails, the
        /// failure is logged and null is returned.
        /// </summary>
        public static Document OpenAndActivateDestinationProject(UIApplication uiapp, string lspecfile, DetailSettingsViewModel viewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(OpenAndActivateDestinationProject)}");

            // The project folder is derived from the spec path, and the file is
            // <folder>\<FileName>.rvt.
            System.IO.DirectoryInfo projectDirectoryInfo = GarbeRenDefaults.GetProjectDir(lspecfile);

            try
            {
                uiapp.OpenAndActivateDocument(projectDirectoryInfo.FullName + "\\" + viewModel.SelDestinationProject.FileName + ".rvt");
            }
            catch(Exception ex)
            {
                // On failure null is returned, not the active document.
                Logger.LogWarning(ex);
                return null;
            }
           

            // After a successful open, the newly activated document is returned.
            return uiapp.ActiveUIDocument.Document;
        }
        public static Document OpenDestinationProject(UIApplication uiapp, string lspecfile, DetailSettingsViewModel viewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(OpenDestinationProject)}");
            // Unlike OpenAndActivateDestinationProject, this opens the file without showing it in
            // the UI.
            System.IO.DirectoryInfo projectDirectoryInfo = GarbeRenDefaults.GetProjectDir(lspecfile);
            Document currentProject = default;
            try
            {
                if (System.IO.File.Exists(projectDirectoryInfo.FullName + "\\" + viewModel.SelDestinationProject.FileName + ".rvt"))
                    currentProject = uiapp.Application.OpenDocumentFile(projectDirectoryInfo.FullName + "\\" + viewModel.SelDestinationProject.FileName + ".rvt");
                else
                {
                    // A missing file returns the active document instead.
                    return uiapp.ActiveUIDocument.Document;
                }
            }
            catch(Exception ex)
            {
                // A failed open is logged and the default null is returned.
                Logger.LogWarning(ex);
            }
            return currentProject;
        }

        public static Document GetMasterCoordinationModel(UIApplication app, string lspecfile)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetMasterCoordinationModel)}");

            // Kept so that non-matching documents can be closed relative to the starting document.
            Document currentProject = app.ActiveUIDocument.Document;
            Document destinationProjectDocument = null;
            var revitProjectFiles = GarbeRenXml.GetRevitProjectFiles(lspecfile);
            var projectDirectoryInfo = GarbeRenDefaults.GetProjectDir(lspecfile);

            foreach (var revitProjectFile in revitProjectFiles)
            {
                // Runs before the found check, so after a match one more file still gets its
                // status updated.
                ProjectTools.UpdateRevitProjectFileStatus(revitProjectFile, projectDirectoryInfo);
                bool matchFound = destinationProjectDocument != null;
                if(matchFound) { break; }
                Document doc = ProjectTools.OpenRevitProjectFile(app, revitProjectFile);
                List<RevitLinkModel> rvtLinks = ProjectTools.GetRevitLinks(doc);
                // Settings are reloaded from the spec file for each project opened.
                DetailSettingsModel detailSettingModel = GetDetailSettings(lspecfile);
                foreach (var rvtLink in rvtLinks) { 
                
                    // A project matches when one of its Revit links has a FilePath exactly equal
                    // to the settings' ReferenceProject.
                    if (String.Compare(rvtLink.FilePath, detailSettingModel.ReferenceProject, false) == 0)
                    {
                        destinationProjectDocument = doc;
                        break;
                    }
                }

                matchFound = destinationProjectDocument != null;
                // Non-matching projects are closed; the matching one stays open for the caller.
                if (!matchFound)
                    SolveTools.CloseCurrentDocument(app, currentProject, doc, false);
            }

            return destinationProjectDocument;
        }

        /// <summary>
        /// Adds a list of detail sheets to each of the specified ViewSheetSets
        /// and reorders each set according to the requested insert position.
        /// </summary>
        /// <param name="doc">The Revit document.</param>
        /// <param name="detailSheets">Detail sheets to append.</param>
        /// <param name="targetSheetSets">ViewSheetSets to append to.</param>
        /// <param name="uiApp">Optional UIApplication, used to silently accept
        /// dialogs Revit shows while the sets are updated.</param>
        public static void AddDetailSheetsToViewSheetSets(
            Document doc,
            List<ViewSheet> detailSheets,
            List<ViewSheetSet> targetSheetSets,
            UIApplication uiApp = null,
            DetailSheetInsertPosition position = DetailSheetInsertPosition.AtEnd,
            string afterSheetNumber = "",
            Dictionary<string, PDFOutputSheetSetSetting> settingsBySheetSetName = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(AddDetailSheetsToViewSheetSets)}");
            // Nothing to add, or no set to add to, returns without touching the print settings.
            if (detailSheets == null || !detailSheets.Any()) return;
            if (targetSheetSets == null || !targetSheetSets.Any()) return;

            EventHandler<Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs> dialogHandler =
                (sender, args) =>
                {
                    Logger.LogDebug($"AddDetailSheetsToViewSheetSets DialogBoxShowing: {args.DialogId}");
                    // While attached, every Revit dialog is answered with result 1 (IDOK).
                    args.OverrideResult(1); // 1 = IDOK
                };
            // The handler is attached only when uiApp is given, and the finally block detaches it
            // even if an exception is thrown.
            if (uiApp != null)
                uiApp.DialogBoxShowing += dialogHandler;

            try
            {
                foreach (ViewSheetSet sheetSet in targetSheetSets)
                {
                    // Each set has its own guard, so a failing set is logged, its uncommitted
                    // transaction rolls back on dispose, and the remaining sets are still
                    // processed.
                    try
                    {
                        String sheetSetName = sheetSet.Name;

                        DetailSheetInsertPosition position_ = position;
                        String afterSheetNumber_ = afterSheetNumber;

                        // Per-set settings override the position and anchor sheet; the lookup
                        // follows the dictionary's own comparer.
                        if (settingsBySheetSetName != null)
                        {
                            PDFOutputSheetSetSetting setting = null;
                            if (settingsBySheetSetName.TryGetValue(sheetSetName, out setting) && setting != null)
                            {
                                position_ = setting.InsertPosition;
                                afterSheetNumber_ = setting.AfterSheetNumber;
                            }
                        }
                        using (Transaction transaction = new Transaction(doc, $"Add detail sheets to '{sheetSetName}'"))
                        {
                            transaction.Start();

                            // Build a fresh ViewSet that includes every existing view
                            // plus the new detail sheets, then assign it.
                            PrintManager printMgr = doc.PrintManager;
                            // ViewSheetSetting is usable only with the Select print range.
                            printMgr.PrintRange = PrintRange.Select;

                            ViewSheetSetting vss = printMgr.ViewSheetSetting;
                            vss.CurrentViewSheetSet = sheetSet;

                            // The current order is captured before membership changes, both for
                            // logging and as the base for the new order.
                            List<View> currentViews = vss.CurrentViewSheetSet.OrderedViewList.ToList();
                            Logger.LogDebug(String.Format("Order before update for '{0}': ", sheetSetName) + String.Join(", ", currentViews.Select(v => (v as ViewSheet)?.SheetNumber)));

                            ViewSet allViews = new ViewSet();
                            foreach (View v in currentViews)
                                allViews.Insert(v);
                            foreach (ViewSheet vs in detailSheets)
                                allViews.Insert(vs);

                            // The set is made manual before its view list is replaced.
                            vss.CurrentViewSheetSet.IsAutomatic = false;
                            vss.CurrentViewSheetSet.Views = allViews;

                            // The new order comes from the old order plus the detail sheets,
                            // placed by position and keyed by sheet number and element id text.
                            List<View> desiredOrder = SheetOrdering.BuildDesiredOrder<View>(
                                currentViews,
                                detailSheets.Cast<View>().ToList(),
                                position_,
                                afterSheetNumber_,
                                v => (v as ViewSheet)?.SheetNumber,
                                v => v.Id.ToString());
                            // The order is applied only when it holds exactly as many views as the
                            // set; otherwise the set keeps its new members without reordering and
                            // a warning is logged.
                            if (desiredOrder.Count == allViews.Size)
                            {
                                vss.CurrentViewSheetSet.OrderedViewList = desiredOrder;
                                Logger.LogDebug(String.Format("Order after update for '{0}' ({1}): ", sheetSetName, position_) + String.Join(", ", desiredOrder.Select(v => (v as ViewSheet)?.SheetNumber)));
                            }
                            else
                            {
                                Logger.LogWarning(String.Format("Skipping order update for '{0}': built {1} ", sheetSetName, desiredOrder.Count) +
                                    String.Format("views but the set holds {0}", allViews.Size));
                            }

                            // Saves the changed sheet set before the transaction commits.
                            vss.Save();

                            transaction.Commit();
                        }

                        Logger.LogDebug($"Added {detailSheets.Count} detail sheets to ViewSheetSet '{sheetSetName}'");
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning($"Failed to add detail sheets to ViewSheetSet '{sheetSet.Name}': {ex.Message}");
                    }
                }
            }
            finally
            {
                if (uiApp != null)
                    uiApp.DialogBoxShowing -= dialogHandler;
            }
        }
        public static void AddDetailSheetsToSelectedPDFOutputSets(
            Document doc,
            DetailSettingsViewModel viewModel,
            UIApplication uiApp = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(AddDetailSheetsToSelectedPDFOutputSets)}");
            // Keyed case-insensitively; a later checked entry with the same name replaces an
            // earlier one.
            Dictionary<String, PDFOutputSheetSetSetting> outputSetSettingsByName = new Dictionary<String, PDFOutputSheetSetSetting>(StringComparer.OrdinalIgnoreCase);

            foreach (var item in viewModel.AvailablePDFOutputSheetSets)
            {
                // Only checked entries with a name are used.
                if (!item.IsChecked || String.IsNullOrEmpty(item.SheetSetName)) continue;

                outputSetSettingsByName[item.SheetSetName] = new PDFOutputSheetSetSetting()
                {
                    SheetSetName = item.SheetSetName,
                    InsertPosition = item.InsertPosition,
                    AfterSheetNumber = item.AfterSheetNumber ?? String.Empty
                };
            }

            if (!outputSetSettingsByName.Any()) return;

            // Returns early, without touching any set, when no detail sheets exist.
            var detailSheets = GetExistingDetailSheets(doc, viewModel);
            if (!detailSheets.Any()) return;

            List<LotJobSheetSet> existingSheetSets = SettingTools.GetLotJobSheetSets(doc);
            List<ViewSheetSet> outputSheetSets = new List<ViewSheetSet>();

            foreach (var lotJobSheetSet in existingSheetSets)
            {
                // Only lot-job sets whose ViewSheetSet name was checked are updated.
                if(lotJobSheetSet.ViewSheetSet != null && outputSetSettingsByName.ContainsKey(lotJobSheetSet.ViewSheetSet.Name))
                    outputSheetSets.Add(lotJobSheetSet.ViewSheetSet);
            }

            if (!outputSheetSets.Any()) return;

            // AtEnd and "" are only defaults; each set's own settings in the map replace them.
            AddDetailSheetsToViewSheetSets(doc, detailSheets, outputSheetSets, uiApp, DetailSheetInsertPosition.AtEnd, "", outputSetSettingsByName);
        }
    }
}
