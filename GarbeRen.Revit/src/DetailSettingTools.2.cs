/*
 * Collects the drafting-view details that detail bubble annotations point to, copies them between
 * documents, and lays them out on new or existing sheets. It then writes sheet and viewport
 * numbers back into the bubbles. Settings are read from an XML file through GarbeRenXml and turned
 * into a DetailSettingsViewModel, which supplies the template title block, sort rows and sheet
 * naming used throughout. CollectDetails drives the main path: resolve details from bubbles, order
 * them by size on a temporary sheet, update matching existing sheets, create sheets for the rest
 * through DetailsGrid placement, then annotate the bubbles and apply template sheet parameters.
 * ImportDetails works separately: it copies drafting views and their contents from a linked
 * document and replaces same-named views only after confirmation. Most document changes run in
 * their own short transactions, so callers must not hold a transaction open on the same document.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Text;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using GarbeRen.Common;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Prompts;
using GarbeRen.Revit.ViewModels;
using MasterSet.FloorPlates;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Holds no state of its own. The constants below tie the bubble annotation family and its
    /// parameters to the code that reads and writes them.
    /// </summary>
    public static class DetailSettingTools
    {
        #region Detail Settings

        /// <summary>
        /// GetDetailBubbles treats an annotation as a bubble only when its family name equals this
        /// value exactly, case included.
        /// </summary>
        public const string NameOfBubbleFamily = "DetailBubble(GarbeRen)";
        /// <summary>
        /// Bubble parameter holding the name of the drafting view the bubble refers to. Grouping,
        /// viewport matching and bubble updates all compare it against view names.
        /// </summary>
        public const string ParameterNameOfDetailId = "DetailID";
        /// <summary>
        /// Bubble parameter that receives the sheet number of the viewport showing the referenced
        /// detail.
        /// </summary>
        public const string ParameterNameOfSheetNumber = "SheetNumber";
        /// <summary>
        /// Bubble parameter that receives the viewport's Detail Number value.
        /// </summary>
        public const string ParameterNameOfViewPortNumber = "ViewPortNumber";
        /// <summary>
        /// Name given to the model that gathers bubbles whose detail id matches no drafting view.
        /// CollectDetails compares against it to tell those bubbles apart from details already on
        /// sheets.
        /// </summary>
        public const string InvalidViewName = "Invalid View Drafting";

        /// <summary>
        /// Maps the domain model to its DTO and writes it to the XML file at path. Any mapping or
        /// write failure is only logged as a warning and not rethrown, so the caller gets no signal
        /// that nothing was saved.
        /// </summary>
        public static void SaveDetailSettings(string path, DetailSettingsModel detailModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(SaveDetailSettings)}");

            try
            {
                RevitDetailSettingsModelDto dto = new DetailSettingsModelMapper().MapToDto(detailModel);
                GarbeRenXml.SaveRevitDetailSettings(path, dto);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Returns the settings read from path. When reading or mapping throws, the failure is only
        /// logged and the freshly constructed default model is returned instead.
        /// </summary>
        public static DetailSettingsModel GetDetailSettings(string path)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetDetailSettings)}");

            DetailSettingsModel detailModel = new DetailSettingsModel();

            try
            {
                RevitDetailSettingsModelDto dto = GarbeRenXml.GetRevitDetailSettings(path);
                detailModel = new DetailSettingsModelMapper().MapToDomain(dto);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            return detailModel;
        }

        /// <summary>
        /// Reads a parameter of the title block type as its display string. Any exception,
        /// including one caused by a parameter that is not found, is logged, and the empty string
        /// is returned.
        /// </summary>
        public static string GetPropertyOfTemplateSheet(FamilySymbol template, string propertyName)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetPropertyOfTemplateSheet)}");

            string value = "";

            try
            {
                value = template.LookupParameter(propertyName).AsValueString();
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            return value;
        }

        /// <summary>
        /// Builds a fresh view model on every call by rereading the settings file and copying it
        /// in. sourceDocForRevitLink and getTemplateSheetDetailsFiles go straight to CopyFrom,
        /// which resolves the stored selections.
        /// </summary>
        public static DetailSettingsViewModel GetDetailSettingsViewModel(Autodesk.Revit.DB.Document doc, string path, Autodesk.Revit.DB.Document sourceDocForRevitLink = null, bool getTemplateSheetDetailsFiles = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetDetailSettingsViewModel)}");

            DetailSettingsViewModel viewModel = new DetailSettingsViewModel(doc);
            viewModel.lspecFile = path;

            DetailSettingsModel detailModel = new DetailSettingsModel();
            detailModel = GetDetailSettings(path);

            viewModel.CopyFrom(detailModel, sourceDocForRevitLink, getTemplateSheetDetailsFiles);

            return viewModel;
        }

        /// <summary>
        /// Each query below rebuilds the whole view model from the settings file just to read one
        /// answer. Several queries in a row therefore reread the file each time, whereas
        /// GetDetailSettingsViewModel returns all values at once.
        /// </summary>
        public static bool IsSettingsGoodForPurging(Autodesk.Revit.DB.Document doc, string path)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(IsSettingsGoodForPurging)}");

            DetailSettingsViewModel viewModel = GetDetailSettingsViewModel(doc, path);

            return viewModel.IsSettingsGoodForPurging();
        }

        /// <summary>
        /// This query and GetSelReferenceProject are the only helpers that pass a source document
        /// through, so CopyFrom can resolve the reference project with it.
        /// </summary>
        public static bool IsSelReferenceProjectGood(Autodesk.Revit.DB.Document doc, string path, Autodesk.Revit.DB.Document sourceDocForRevitLink = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(IsSelReferenceProjectGood)}");

            DetailSettingsViewModel viewModel = GetDetailSettingsViewModel(doc, path, sourceDocForRevitLink);

            return viewModel.IsSelReferenceProjectGood();
        }

        public static RevitLinkModel GetSelReferenceProject(Autodesk.Revit.DB.Document doc, string path, Autodesk.Revit.DB.Document sourceDocForRevitLink = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetSelReferenceProject)}");

            DetailSettingsViewModel viewModel = GetDetailSettingsViewModel(doc, path, sourceDocForRevitLink);

            return viewModel.SelReferenceProject;
        }

        /// <summary>
        /// The template sheet, view title and destination project queries resolve their selections
        /// with doc alone.
        /// </summary>
        public static FamilySymbol GetSelTemplateSheet(Autodesk.Revit.DB.Document doc, string path)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetSelTemplateSheet)}");

            DetailSettingsViewModel viewModel = GetDetailSettingsViewModel(doc, path);

            return viewModel.SelTemplateSheet;
        }

        public static ElementType GetSelTemplateViewTitle(Autodesk.Revit.DB.Document doc, string path)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetSelTemplateViewTitle)}");

            DetailSettingsViewModel viewModel = GetDetailSettingsViewModel(doc, path);

            return viewModel.SelTemplateViewTitle;
        }

        public static GarbeRen.Common.Models.RevitProjectFile GetSelDestinationProjectFile(Autodesk.Revit.DB.Document doc, string path)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetSelDestinationProjectFile)}");

            DetailSettingsViewModel viewModel = GetDetailSettingsViewModel(doc, path);

            return viewModel.SelDestinationProject;
        }

        #endregion

        #region Detail Importing

        /// <summary>
        /// Returns the generic annotation instances of the bubble family that carry a DetailID
        /// parameter. By default, bubbles whose DetailID display string is null or empty are left
        /// out. getBubbleWithBlankDetailId keeps them, which RemoveUnusedDetailBubbles relies on.
        /// </summary>
        public static List<AnnotationSymbol> GetDetailBubbles(Autodesk.Revit.DB.Document doc, bool getBubbleWithBlankDetailId = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetDetailBubbles)}");

            List<AnnotationSymbol> bubbles = new List<AnnotationSymbol>();

            FilteredElementCollector bubbleCollector = new FilteredElementCollector(doc);
            bubbleCollector.OfCategory(BuiltInCategory.OST_GenericAnnotation);
            bubbleCollector.OfClass(typeof(FamilyInstance));
            // The category and FamilyInstance filters leave generic annotation instances, which
            // the Revit API exposes as AnnotationSymbol, so each element is cast to that type.
            IEnumerable<AnnotationSymbol> annoSyms = bubbleCollector.Select(AnnoSym => (AnnotationSymbol)AnnoSym);

            // string.Compare with ignoreCase false is case-sensitive: a family whose name differs
            // only in capitalization is not taken as a bubble.
            IEnumerable<AnnotationSymbol> targbubbles = annoSyms.Where(AnnoSym => string.Compare(((FamilySymbol)AnnoSym.AnnotationSymbolType).Family.Name, NameOfBubbleFamily, false) == 0);

            foreach (AnnotationSymbol bubble in targbubbles)
            {
                Parameter prDetailNumber = bubble.LookupParameter(ParameterNameOfDetailId);
                // Bubbles without the DetailID parameter are never returned, even when blank ids
                // are requested.
                if (prDetailNumber is null)
                    continue;

                if (string.IsNullOrEmpty(prDetailNumber.AsValueString()) && getBubbleWithBlankDetailId is false)
                    continue;

                bubbles.Add(bubble);
            }

            return bubbles;
        }

        /// <summary>
        /// Groups bubbles by the drafting view in sourceDoc whose name equals their DetailID and
        /// wraps each group in a ViewDraftingModel. Bubbles that match no view go into one extra
        /// model named InvalidViewName, which is added last and only when it is non-empty.
        /// geometryDoc is handed to every DetailBubbleModel and may be null, as
        /// GetDetailsFromSourceDocument passes it.
        /// </summary>
        public static List<ViewDraftingModel> GetDetailsWithAssociatedAssignedBubbles(Autodesk.Revit.DB.Document doc, List<AnnotationSymbol> bubbles, Autodesk.Revit.DB.Document geometryDoc, Autodesk.Revit.DB.Document sourceDoc = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetDetailsWithAssociatedAssignedBubbles)}");

            List<ViewDraftingModel> details = new List<ViewDraftingModel>();

            // An empty bubble list returns an empty list before sourceDoc is defaulted or any
            // collector is built.
            if (!bubbles.Any())
                return details;

            // Without a separate source document, views are looked up in doc itself.
            if (sourceDoc is null)
                sourceDoc = doc;

            Dictionary<ElementId, List<AnnotationSymbol>> bubblesByDetailId = GroupBubblesByDetailId(bubbles, sourceDoc);

            // Collects the bubbles of every group whose key does not resolve to a ViewDrafting,
            // including the InvalidElementId group produced by GroupBubblesByDetailId.
            ViewDraftingModel notFoundDetail = new ViewDraftingModel() { ViewDraftingName = InvalidViewName };
            List<DetailBubbleModel> listOfnotGroupedBubbles = new List<DetailBubbleModel>();

            foreach (var bubblesOfaDetail in bubblesByDetailId)
            {
                // GetElement on InvalidElementId yields no ViewDrafting, which sends the unmatched
                // group down this branch. A key resolving to any other element type takes the same
                // branch.
                ViewDrafting? drafting = sourceDoc.GetElement(bubblesOfaDetail.Key) as ViewDrafting;
                if (drafting is null)
                {
                    listOfnotGroupedBubbles.AddRange(bubblesOfaDetail.Value.Select(ans => new DetailBubbleModel(geometryDoc, ans)));
                    continue;
                }

                ViewDraftingModel detail = new ViewDraftingModel(drafting);
                // Each bubble becomes a DetailBubbleModel built against geometryDoc, in the order
                // the grouping collected them.
                detail.DetailBubbles = new ObservableCollection<DetailBubbleModel>(bubblesOfaDetail.Value.Select(ans => new DetailBubbleModel(geometryDoc, ans)));
                details.Add(detail);
            }

            // Example: two bubbles, one naming an existing view and one naming no view, give two
            // models: the found view with its bubble, then the InvalidViewName model holding the
            // other bubble.
            notFoundDetail.DetailBubbles = new ObservableCollection<DetailBubbleModel>(listOfnotGroupedBubbles);

            if (notFoundDetail.DetailBubbles.Any())
                details.Add(notFoundDetail);

            return details;
        }

        /// <summary>
        /// Runs the same grouping with no geometry document. doc is still the fallback when
        /// sourceDoc is null.
        /// </summary>
        public static List<ViewDraftingModel> GetDetailsFromSourceDocument(Autodesk.Revit.DB.Document doc, List<AnnotationSymbol> bubbles, Autodesk.Revit.DB.Document sourceDoc = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetDetailsFromSourceDocument)}");

            return GetDetailsWithAssociatedAssignedBubbles(doc, bubbles, null, sourceDoc);
        }

        /// <summary>
        /// Maps each bubble to the id of every drafting view in sourceDoc whose name equals its
        /// DetailID, case-sensitively. A bubble with no match is filed under
        /// ElementId.InvalidElementId. A bubble matching several same-named views is added under
        /// each of their ids, so it can appear in more than one group. Bubbles without the
        /// parameter are dropped.
        /// </summary>
        private static Dictionary<ElementId, List<AnnotationSymbol>> GroupBubblesByDetailId(List<AnnotationSymbol> bubbles, Autodesk.Revit.DB.Document sourceDoc)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GroupBubblesByDetailId)}");

            Dictionary<ElementId, List<AnnotationSymbol>> bubblesByDetailId = new Dictionary<ElementId, List<AnnotationSymbol>>();

            foreach (AnnotationSymbol bubble in bubbles)
            {
                Parameter? prDetailNumber = bubble.LookupParameter(ParameterNameOfDetailId);

                if (prDetailNumber is null)
                    continue;

                // A blank or null DetailID is not filtered out here; it goes through the same name
                // comparison as any other value.
                string strDetailNumber = prDetailNumber.AsValueString();

                // The view scan is rebuilt for every bubble, so the cost grows with the number of
                // bubbles times the number of drafting views.
                FilteredElementCollector viewDraftingCollector = new FilteredElementCollector(sourceDoc);
                viewDraftingCollector.OfClass(typeof(ViewDrafting));
                IEnumerable<ViewDrafting> viewDraftingMatch = viewDraftingCollector.Select(vd => (ViewDrafting)vd).Where(vd => string.Compare(vd.Name, strDetailNumber, false) == 0);

                if (viewDraftingMatch.Any() is false)
                {
                    ElementId notFoundDetailElementId = ElementId.InvalidElementId;
                    // The key is created on first use and the bubble is appended to it, so all
                    // unmatched bubbles share one list.
                    if (bubblesByDetailId.ContainsKey(notFoundDetailElementId) is false)
                        bubblesByDetailId.Add(notFoundDetailElementId, new List<AnnotationSymbol>());

                    if (bubblesByDetailId.ContainsKey(notFoundDetailElementId))
                        bubblesByDetailId[notFoundDetailElementId].Add(bubble);

                    continue;
                }

                foreach (var viewDrafting in viewDraftingMatch)
                {
                    ElementId viewDraftingElementId = viewDrafting.Id;
                    if (bubblesByDetailId.ContainsKey(viewDraftingElementId) is false)
                        bubblesByDetailId.Add(viewDraftingElementId, new List<AnnotationSymbol>());

                    if (bubblesByDetailId.ContainsKey(viewDraftingElementId))
                        bubblesByDetailId[viewDraftingElementId].Add(bubble);
                }
            }

            return bubblesByDetailId;
        }

        /// <summary>
        /// Copies the drafting views behind viewDraftingModels from the linked document selected in
        /// viewModel into doc. If no name collides with a view already in doc, all views are
        /// duplicated. Otherwise new names are duplicated and colliding ones are refilled in place
        /// after confirmation. Returns false when the linked document cannot be obtained or the
        /// replacement is declined, and true otherwise. Views copied as new are appended to
        /// closedViewDrafting.
        /// </summary>
        public static bool ImportDetailsFromRevitLink(Autodesk.Revit.DB.Document doc, DetailSettingsViewModel viewModel, List<ViewDraftingModel> viewDraftingModels, List<ViewDrafting> closedViewDrafting, bool IsSolvingProcess = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(ImportDetailsFromRevitLink)}");

            bool success = true;

            FilteredElementCollector viewDraftingCollector = new FilteredElementCollector(doc);
            viewDraftingCollector.OfClass(typeof(ViewDrafting));

            // The ids and names of the views in viewDraftingModels are used against this refDoc
            // below, so those views are expected to belong to the same linked document.
            Autodesk.Revit.DB.Document refDoc = ProjectTools.GetDocumentFromRevitLink(doc, viewModel.SelReferenceProject);

            if (refDoc is null)
                return !success;

            FilteredElementCollector viewDraftingOtherCollector = new FilteredElementCollector(refDoc);
            viewDraftingOtherCollector.OfClass(typeof(ViewDrafting));

            IEnumerable<ViewDrafting> viewDraftingModelsName = viewDraftingModels.Select(vdm => vdm.ViewDrafting);
            // Models without a ViewDrafting, such as the InvalidViewName group, are dropped, so
            // bubbles with unknown ids import nothing. The sequence stays lazy and is re-evaluated
            // every time it is enumerated below.
            viewDraftingModelsName = viewDraftingModelsName.Where(vm => vm is not null)!;

            // Only an exact, case-sensitive name match counts as a duplicate.
            var detailOutsides = viewDraftingCollector.Where(dv1 => viewDraftingModelsName.Any(dv2 => string.Compare(dv1.Name, dv2.Name, false) == 0));

            bool isAnyDuplicatedDetails = detailOutsides.Any();
            if (isAnyDuplicatedDetails)
            {
                List<ViewDrafting> importingDetails = viewDraftingModelsName.ToList();
                // Splits the importing views into those whose name already exists in doc and the
                // rest. The rest are found through ViewDraftingComparer.
                var targExistingDetails = importingDetails.Where(dv1 => viewDraftingCollector.Any(dv2 => string.Compare(dv1.Name, dv2.Name, false) == 0));
                List<ViewDrafting> existingDetails = targExistingDetails.ToList();
                List<ViewDrafting> newDetails = importingDetails.Except(existingDetails, new ViewDraftingComparer()).ToList();

                // New views are copied before anyone is asked about replacements. They therefore
                // stay in doc even if the replacement is then declined and the method returns
                // false.
                if (newDetails.Count > 0)
                {
                    DuplicateDraftingViews(refDoc, newDetails, doc);
                    closedViewDrafting.AddRange(newDetails);
                }

                if (existingDetails.Any())
                {
                    ObservableCollection<ViewDraftingModel>? existingDetailsObservable = null;

                    // In the solving process with ReplaceAllExistingDetails set, every colliding
                    // view is replaced without any dialog. The list is taken straight from
                    // ReplaceViewDraftingViewModel.
                    if (IsSolvingProcess && viewModel.ReplaceAllExistingDetails == true)
                    {
                        ReplaceViewDraftingViewModel selViewDraftingViewModel = new ReplaceViewDraftingViewModel(existingDetails);
                        existingDetailsObservable = selViewDraftingViewModel.MasterSetDraftingViews;
                    }
                    else
                    {
                        // Interactive path: a Yes/No box comes first, then the selection dialog.
                        // Answering No, or closing the dialog without confirming, leaves the
                        // collection null.
                        if (System.Windows.MessageBox.Show("There are existing details in the project that will be replaced. Do you want to proceed with the replacement?", "Replace Existing Details", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
                            existingDetailsObservable = ShowReplaceViewDrafting(existingDetails);
                    }

                    // null means the replacement was refused, so failure is reported. An empty
                    // selection is different: it falls through and replaces nothing.
                    if (existingDetailsObservable is null)
                        return !success;

                    if (existingDetailsObservable.Count > 0)
                    {
                        // The chosen source views replace the list, and the doc views with the
                        // same names become the targets whose contents are cleared and recopied.
                        existingDetails = existingDetailsObservable.Select(viewDraftingModel => viewDraftingModel.ViewDrafting).ToList();
                        IEnumerable<Element> toRemovedViews1 = viewDraftingCollector.Where(dv1 => existingDetails.Any(dv2 => string.Compare(dv1.Name, dv2.Name, false) == 0));
                        List<Element> toRemovedViews = toRemovedViews1.ToList();
                        ReplaceDraftingViews(refDoc, existingDetails, toRemovedViews, doc);
                    }
                }
            }
            else
            {
                // With no collisions, every importing view is copied as a new view and recorded
                // for closing.
                DuplicateDraftingViews(refDoc, viewDraftingModelsName, doc);
                closedViewDrafting.AddRange(viewDraftingModelsName.ToList());
            }

            return success;
        }

        /// <summary>
        /// Refreshes the open views, then closes every open UI view in doc whose view name equals
        /// one of the given detail names.
        /// </summary>
        public static void CloseViewAfterImporting(Autodesk.Revit.DB.Document doc, List<ViewDrafting> details)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CloseViewAfterImporting)}");

            UIDocument UiDoc = new UIDocument(doc);
            UiDoc.UpdateAllOpenViews();
            IList<UIView> openViews = UiDoc.GetOpenUIViews();
            IEnumerable<string> detailNames = details.Select(vd => vd.Name);

            foreach (UIView view1 in openViews)
            {
                // An open UIView only carries an id, so the view element is fetched to compare
                // names.
                View view2 = (View)doc.GetElement(view1.ViewId);
                if (detailNames.Contains(view2.Name))
                    view1.Close();
            }
        }

        /// <summary>
        /// Pairs each source view with the target view of the same name through
        /// MapElementIdDraftingView, then clears and recopies each target's contents. Views present
        /// on only one side get no pair. The sum of copied element counts is returned.
        /// </summary>
        private static int ReplaceDraftingViews(Autodesk.Revit.DB.Document fromDocument, IEnumerable<ViewDrafting> fromViews, IEnumerable<Element> toViews, Autodesk.Revit.DB.Document toDocument)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(ReplaceDraftingViews)}");

            int totalItemCopied = 0;

            List<ViewDrafting> fromOrderedViews = fromViews.AsEnumerable().ToList();
            List<ElementId> fromElementIds = fromOrderedViews.ConvertAll(view => view.Id);
            List<Element> toOrderedViews = toViews.AsEnumerable().ToList();
            List<ElementId> toElementIds = toOrderedViews.ConvertAll(view => view.Id);

            Dictionary<ElementId, ElementId> mapElementIdDraftingView = MapElementIdDraftingView(fromDocument, fromElementIds, toElementIds, toDocument);

            foreach (ElementId fromViewId in mapElementIdDraftingView.Keys)
            {
                View? fromView = fromDocument.GetElement(fromViewId) as View;
                View? toView = toDocument.GetElement(mapElementIdDraftingView[fromViewId]) as View;
                totalItemCopied += ReplaceDetailingAcrossViews(fromView, toView);
            }

            return totalItemCopied;
        }

        /// <summary>
        /// Copy detailings of source views to destination views
        /// </summary>
        /// <param name="fromDocument">Document where source views are in</param>
        /// <param name="toDocument">Document where destination views are in</param>
        public static int DuplicateDraftingViews(Autodesk.Revit.DB.Document fromDocument, IEnumerable<ViewDrafting> views, Autodesk.Revit.DB.Document toDocument)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(DuplicateDraftingViews)}");

            int totalItemCopied = 0;

            List<ViewDrafting> orderedViews = views.AsEnumerable().ToList();
            List<ElementId> elementIds = orderedViews.ConvertAll(view => view.Id);

            // The view elements themselves are copied first and matched to their sources by name.
            // Only then is each copy filled with the source view's contents.
            Dictionary<ElementId, ElementId> copiedElementIds = DuplicateElementsAcrossDocuments(fromDocument, elementIds, toDocument);

            foreach (var fromViewId in copiedElementIds.Keys)
            {
                try
                {
                    View? fromView = fromDocument.GetElement(fromViewId) as View;
                    View? toView = toDocument.GetElement(copiedElementIds[fromViewId]) as View;

                    // A pair that no longer resolves to two views is logged and skipped without
                    // adding to the count.
                    if (fromView is null || toView is null)
                    {
                        Logger.LogWarning($"{nameof(DetailSettingTools)}.{nameof(DuplicateDraftingViews)}: Could not resolve view pair for source ElementId {fromViewId} — skipping.");
                        continue;
                    }

                    totalItemCopied += DuplicateDetailingAcrossViews(fromView, toView);
                }
                catch (Exception ex)
                {
                    // A failure on one view is isolated. Its name is fetched on a best-effort
                    // basis for the message, and the error goes to the log and, when a session
                    // exists, to its failure list. The loop then moves on to the next view.
                    string viewName = string.Empty;
                    try { viewName = fromDocument.GetElement(fromViewId)?.Name; }
                    catch { }

                    string message = $"Detail Import: Failed to copy contents of view '{viewName}' (ElementId {fromViewId}). Error: {ex.Message}";
                    Logger.LogWarning($"{nameof(DetailSettingTools)}.{nameof(DuplicateDraftingViews)}: {message}");
                    ExtApp.thisApp.sl?.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage(ex.StackTrace, message));
                }
            }

            return totalItemCopied;
        }

        /// <summary>
        /// Copy elements from a document to a document
        /// </summary>
        /// <param name="fromDocument">Document containing the elements to be copied</param>
        /// <param name="elementIds">IDs of the elements in the source document</param>
        /// <param name="toDocument">Target document</param>
        private static Dictionary<ElementId, ElementId> DuplicateElementsAcrossDocuments(Autodesk.Revit.DB.Document fromDocument, ICollection<ElementId> elementIds, Autodesk.Revit.DB.Document toDocument)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(DuplicateElementsAcrossDocuments)}");

            var mapping = new Dictionary<ElementId, ElementId>();
            ICollection<ElementId>? copiedElementIds;

            using (Transaction t = new Transaction(toDocument, "Duplicate elements"))
            {
                GarbeRen.Revit.FailureProcessor.FailureHandler.SetIgnoreWarningMode(t);
                t.Start();

                // Copy elements from source document to target document
                CopyPasteOptions options = new CopyPasteOptions();
                options.SetDuplicateTypeNamesHandler(new GarbeRen.Revit.FailureProcessor.DuplicateTypeNameHandler());

                copiedElementIds = ElementTransformUtils.CopyElements(fromDocument, elementIds, toDocument, Transform.Identity, options);
                t.Commit();
            }

            // The returned ids are matched back to their sources by element name after the commit.
            // A copy whose name differs from its source gets no entry, so its contents are never
            // copied.
            mapping = MapElementIdDraftingView(fromDocument, elementIds, copiedElementIds, toDocument);
            return mapping;
        }

        /// <summary>
        /// Copy detailings in a source view to a destination view
        /// </summary>
        /// <param name="fromView">View where crop source, detail lines and model instances are in</param>
        /// <param name="toView">View where crop target to be</param>
        private static int DuplicateDetailingAcrossViews(View fromView, View toView)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(DuplicateDetailingAcrossViews)}");

            // Collects the elements visible in fromView. The inverted filter on InvalidElementId
            // keeps only elements that have a category.
            var collector = new FilteredElementCollector(fromView.Document, fromView.Id);
            collector.WherePasses(new ElementCategoryFilter(ElementId.InvalidElementId, true));

            var toCopy = collector.ToElementIds();

            // Filter out non-copyable elements (Viewport, invalid or null elements) before the copy operation.
            var validToCopy = FilterNonCopyableElements(fromView.Document, toCopy, fromView.Name);

            int itemCopied = 0;
            // A view that is empty, or left empty by the filtering, opens no transaction and
            // reports zero.
            if (validToCopy.Count > 0)
            {
                using (Transaction t = new Transaction(toView.Document, "Duplicate view detailing"))
                {
                    GarbeRen.Revit.FailureProcessor.FailureHandler.SetIgnoreWarningMode(t);
                    t.Start();

                    var options = new CopyPasteOptions();
                    options.SetDuplicateTypeNamesHandler(new GarbeRen.Revit.FailureProcessor.DuplicateTypeNameHandler());

                    // CopyElementsSafely runs inside this single transaction, so any one-by-one
                    // fallback copies commit together.
                    itemCopied = CopyElementsSafely(fromView, validToCopy, toView, options);
                    t.Commit();
                }
            }

            return itemCopied;
        }

        /// <summary>
        /// Filters out elements that cannot be copied between views/documents.
        /// This includes Viewport elements and invalid or null elements.
        /// </summary>
        private static List<ElementId> FilterNonCopyableElements(Autodesk.Revit.DB.Document doc, ICollection<ElementId> elementIds, string viewName)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(FilterNonCopyableElements)}");

            var validIds = new List<ElementId>();
            var filteredInfo = new List<string>();

            foreach (ElementId id in elementIds)
            {
                Element element = doc.GetElement(id);
                // An id that no longer resolves, or an element that is no longer valid, is
                // recorded and dropped.
                if (element == null || !element.IsValidObject)
                {
                    filteredInfo.Add($"ElementId {id} (invalid/null)");
                    Logger.LogWarning($"{nameof(DetailSettingTools)}.{nameof(FilterNonCopyableElements)}: Filtered invalid element {id} in view '{viewName}'");
                    continue;
                }

                // Viewport elements are created by Revit when a view is placed on a sheet.
                // They have specific category "Viewports" and cannot be copied between views/documents.
                if (element is Viewport)
                {
                    string categoryName = element.Category != null ? element.Category.Name : "No Category";
                    filteredInfo.Add($"ElementId {id} (Type: {element.GetType().Name}, Category: {categoryName})");
                    Logger.LogWarning($"{nameof(DetailSettingTools)}.{nameof(FilterNonCopyableElements)}: Filtered Viewport element {id} in view '{viewName}'");
                    continue;
                }

                validIds.Add(id);
            }

            // All dropped ids for the view are summarized in one message. It is added to the
            // session failure list when ExtApp.thisApp.sl exists, and it is always logged.
            if (filteredInfo.Count > 0)
            {
                string failureMessage = $"Detail Import: Filtered {filteredInfo.Count} non-copyable element(s) from view '{viewName}': {string.Join("; ", filteredInfo)}";
                if (ExtApp.thisApp.sl != null)
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", failureMessage));
                Logger.LogWarning(failureMessage);
            }

            return validIds;
        }

        /// <summary>
        /// Copies elements in one batch and falls back to per-element copy only when the batch fails.
        /// In the fallback, an element that fails is skipped and the failure is logged as a FailureMessage.
        /// </summary>
        private static int CopyElementsSafely(View fromView, List<ElementId> toCopy, View toView, CopyPasteOptions options)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CopyElementsSafely)}");

            string viewName = fromView.Name;
            int itemCopied = 0;

            // Try batch copy first (fast path for valid elements)
            try
            {
                // The view-to-view CopyElements overload places view-specific elements into the
                // target view, and the Identity transform keeps their positions unchanged.
                var copied = ElementTransformUtils.CopyElements(fromView, toCopy, toView, Transform.Identity, options);
                itemCopied = copied.Count;
                // The count is the number of ids Revit returns for the copy, not the number of ids
                // requested.
                return itemCopied;
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(DetailSettingTools)}.{nameof(CopyElementsSafely)}: Batch CopyElements failed for view '{viewName}' with {toCopy.Count} elements. Error: {ex.Message}. Falling back to individual copy.");
            }

            // Fallback: copy elements one-by-one, skip failures
            var failedElements = new List<string>();
            // Example: with 50 ids where one cannot be copied, the batch fails as a whole. The 49
            // single copies then succeed, the one failure is listed, and the count covers the 49.
            foreach (ElementId id in toCopy)
            {
                try
                {
                    var singleCollection = new List<ElementId> { id };
                    var copiedSingle = ElementTransformUtils.CopyElements(fromView, singleCollection, toView, Transform.Identity, options);
                    itemCopied += copiedSingle.Count;
                }
                catch (Exception ex)
                {
                    // Type and category are looked up only to describe the failure. A missing
                    // element is reported as Unknown, and a missing category as No Category.
                    Element? element = fromView.Document.GetElement(id);
                    string typeName = element != null ? element.GetType().Name : "Unknown";
                    string category = element != null && element.Category != null ? element.Category.Name : "No Category";
                    failedElements.Add($"ElementId {id} (Type: {typeName}, Category: {category})");
                    Logger.LogWarning($"{nameof(DetailSettingTools)}.{nameof(CopyElementsSafely)}: Failed to copy ElementId {id} (Type: {typeName}, Category: {category}) in view '{viewName}'. Error: {ex.Message}");
                }
            }

            if (failedElements.Count > 0)
            {
                string failureMessage = $"Detail Import: Failed to copy {failedElements.Count} element(s) in view '{viewName}': {string.Join("; ", failedElements)}";
                if (ExtApp.thisApp.sl != null)
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", failureMessage));
                Logger.LogWarning(failureMessage);
            }

            return itemCopied;
        }

        /// <summary>
        /// Matches source and target ids purely by element name, regardless of order or count.
        /// Elements with empty names are ignored. Two elements on the same side sharing a non-empty
        /// name make Dictionary.Add throw. Example: sources named A and B with targets named B and
        /// C give one pair, B to B.
        /// </summary>
        private static Dictionary<ElementId, ElementId> MapElementIdDraftingView(Autodesk.Revit.DB.Document fromDocument, ICollection<ElementId> fromElementIds, ICollection<ElementId> toElementIds, Autodesk.Revit.DB.Document toDocument)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(MapElementIdDraftingView)}");

            Dictionary<ElementId, ElementId> mapping = new Dictionary<ElementId, ElementId>();

            // Create a mapping between source element ids and target element ids using element name
            Dictionary<string, ElementId> sourceNameToElementId = new Dictionary<string, ElementId>();
            foreach (ElementId fromElementId in fromElementIds)
            {
                Element fromElement = fromDocument.GetElement(fromElementId);
                string sourceName = fromElement.Name;
                if (!string.IsNullOrEmpty(sourceName))
                    sourceNameToElementId.Add(sourceName, fromElementId);
            }

            Dictionary<string, ElementId> toNameToElementId = new Dictionary<string, ElementId>();
            foreach (ElementId toElementId in toElementIds)
            {
                Element toElement = toDocument.GetElement(toElementId);
                string toName = toElement.Name;
                if (!string.IsNullOrEmpty(toName))
                    toNameToElementId.Add(toName, toElementId);
            }

            // Link source element Ids to target element Ids
            foreach (string sourceName in sourceNameToElementId.Keys)
            {
                ElementId targetId = null;
                if (toNameToElementId.TryGetValue(sourceName, out targetId))
                    mapping.Add(sourceNameToElementId[sourceName], targetId);
            }

            return mapping;
        }

        /// <summary>
        /// Clears toView and refills it from fromView. Every categorized element visible in toView
        /// is deleted in its own committed transaction before DuplicateDetailingAcrossViews runs in
        /// a second one, so the deletion stands even if the copy brings nothing over.
        /// </summary>
        private static int ReplaceDetailingAcrossViews(View fromView, View toView)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(ReplaceDetailingAcrossViews)}");

            var collector = new FilteredElementCollector(toView.Document, toView.Id);
            collector.WherePasses(new ElementCategoryFilter(ElementId.InvalidElementId, true));

            var toRemove = collector.ToElementIds();
            int itemCopied = 0;

            if (toRemove.Count > 0)
            {
                using (Transaction t = new Transaction(toView.Document, "Delete view detailing"))
                {
                    t.Start();

                    toView.Document.Delete(toRemove);
                    t.Commit();
                }
            }

            itemCopied = DuplicateDetailingAcrossViews(fromView, toView);
            return itemCopied;
        }

        /// <summary>
        /// Shows the replacement dialog modally and returns the views selected in it. Returns null
        /// when the dialog closes with anything other than true. The window is kept on
        /// ExtApp.thisApp.ReplaceViewDrafting while shown.
        /// </summary>
        public static ObservableCollection<ViewDraftingModel> ShowReplaceViewDrafting(IEnumerable<ViewDrafting> fromViewDrafting)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(ShowReplaceViewDrafting)}");

            ReplaceViewDraftingViewModel viewModel = new ReplaceViewDraftingViewModel(fromViewDrafting);
            ExtApp.thisApp.ReplaceViewDrafting = new Views.ReplaceViewDrafting(viewModel);

            if (ExtApp.thisApp.ReplaceViewDrafting.ShowDialog() is true)
                return viewModel.SelDraftingViews;
            else
                return null;
        }

        #endregion

        #region Detail Collecting

        /// <summary>
        /// Finds sheets in doc that match these settings. A sheet qualifies when it holds an
        /// instance of the template title block type, and its name and the text before its trailing
        /// digits equal those of the default sort data or of any sort row. Empty row values fall
        /// back to the defaults. An error on one title block is logged and the scan continues.
        /// </summary>
        public static List<ViewSheet> GetExistingDetailSheets(Autodesk.Revit.DB.Document doc, DetailSettingsViewModel viewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetExistingDetailSheets)}");

            List<ViewSheet> existingSheets = new List<ViewSheet>();

            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector.OfCategory(BuiltInCategory.OST_TitleBlocks);
            collector.OfClass(typeof(FamilyInstance));

            if (collector.Any() is false)
                return existingSheets;

            // Title blocks are the starting point because each instance's OwnerViewId is the sheet
            // it sits on.
            foreach (FamilyInstance titleBlock in collector)
            {
                try
                {
                    // The cast throws when the owner is not a sheet; the catch below logs that and
                    // moves to the next title block.
                    ViewSheet? viewSheet = (ViewSheet)doc.GetElement(titleBlock.OwnerViewId);
                    if (viewSheet is null)
                        continue;

                    Parameter prSheetName = viewSheet.LookupParameter("Sheet Name");
                    Parameter prSheetNumber = viewSheet.LookupParameter("Sheet Number");
                    if (prSheetName is null || prSheetNumber is null)
                        continue;

                    FamilySymbol familySymbol = titleBlock.Symbol;
                    bool matchTemplate = false;

                    // The template id is resolved again for every title block. When the selected
                    // type is not in doc, the first title block type in doc is compared instead.
                    ElementId defaultIdTemplateSheet = viewModel.SelTemplateSheet.Id;
                    HandleMissingTemplateSheetDuringLotJob(doc, viewModel, ref defaultIdTemplateSheet);

                    if (familySymbol.Id == defaultIdTemplateSheet)
                        matchTemplate = true;

                    string sheetNumber = "";
                    string templateSheetNumber = "";
                    string number = prSheetNumber.AsValueString();
                    var letter = "";

                    // With these argument positions, the non-digit prefix lands in sheetNumber and
                    // the digits in letter, which is then discarded. The checks below therefore
                    // compare prefixes, not serials. Example: sheet number D-104 and initial
                    // number D-100 both give D- and match.
                    GetNumberAndLetterFromInitialNumber(number, ref letter, ref sheetNumber);

                    string initialSheetNumber = viewModel.DefaultSortSubData.InitialSheetNumber;
                    letter = "";

                    GetNumberAndLetterFromInitialNumber(initialSheetNumber, ref letter, ref templateSheetNumber);

                    // Equals here is ordinal and case-sensitive, unlike the lower-cased comparison
                    // used when numbering new sheets.
                    if (prSheetName.AsValueString().Equals(viewModel.DefaultSortSubData.SheetName) && sheetNumber.Equals(templateSheetNumber) && matchTemplate)
                    {
                        existingSheets.Add(viewSheet);
                        continue;
                    }

                    // Default sort/subsort data does not match

                    if (viewModel.SortSubSortRows.Any())
                    {
                        // Sort rows are tried in order and the first match adds the sheet, so one
                        // title block adds its sheet at most once.
                        foreach (var sortDataModel in viewModel.SortSubSortRows)
                        {
                            string sheetName = sortDataModel.SheetName;
                            string initialNumber = sortDataModel.InitialSheetNumber;

                            if (string.IsNullOrEmpty(sheetName))
                                sheetName = viewModel.DefaultSortSubData.SheetName;

                            if (string.IsNullOrEmpty(initialNumber))
                                initialNumber = viewModel.DefaultSortSubData.InitialSheetNumber;

                            templateSheetNumber = "";
                            string initialNumber2 = initialNumber;
                            letter = "";
                            GetNumberAndLetterFromInitialNumber(initialNumber2, ref letter, ref templateSheetNumber);

                            if (prSheetName.AsValueString().Equals(sheetName) && sheetNumber.Equals(templateSheetNumber) && matchTemplate)
                            {
                                existingSheets.Add(viewSheet);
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

            return existingSheets;
        }

        /// <summary>
        /// Creates new sheets for details, one sort row at a time. Each row takes the details whose
        /// View Sort and View Subsort equal its Sort and SubSort exactly. The details left over are
        /// laid out afterwards with default sheet naming. Details too large for an empty sheet are
        /// appended to notFittedDetails.
        /// </summary>
        public static List<DetailsGrid> GenerateSheetsAndInsertDetails(Autodesk.Revit.DB.Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel, List<ViewDraftingModel> notFittedDetails)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GenerateSheetsAndInsertDetails)}");

            List<SortSubSortRowDataModel> sortDataList = new List<SortSubSortRowDataModel>(settingsViewModel.SortSubSortRows);

            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();

            if (details.Any() is false)
                return detailsGrids;

            if (sortDataList.Any())
            {
                List<ViewDraftingModel> doneDetail = new List<ViewDraftingModel>();

                foreach (SortSubSortRowDataModel sortData in sortDataList)
                {
                    IEnumerable<ViewDraftingModel> detailFiltered = details.Where(detail => string.Compare(detail.ViewSort, sortData.Sort, false) == 0 && string.Compare(detail.ViewSubsort, sortData.SubSort, false) == 0);

                    if (detailFiltered.Any() is false)
                        continue;

                    List<ViewDraftingModel> groupOfDetailToInsert = detailFiltered.ToList();

                    // Grouped details are recorded so that the leftover pass excludes them through
                    // ViewDraftingModelComparer.
                    doneDetail.AddRange(groupOfDetailToInsert);
                    detailsGrids.AddRange(GenerateSheetsAndInsertDetailsFollowingGroupSort(doc, groupOfDetailToInsert, settingsViewModel, notFittedDetails, sortData));
                }

                // Leftover details get no sort row, so their sheets use the default sheet name and
                // initial number.
                List<ViewDraftingModel> groupOfNotMatchDetailsToInsert = details.Except(doneDetail, new ViewDraftingModelComparer()).ToList();

                if (details.Any())
                    detailsGrids.AddRange(GenerateSheetsAndInsertDetailsFollowingGroupSort(doc, groupOfNotMatchDetailsToInsert, settingsViewModel, notFittedDetails));
            }
            else
            {
                detailsGrids.AddRange(GenerateSheetsAndInsertDetailsFollowingGroupSort(doc, details, settingsViewModel, notFittedDetails));
            }

            return detailsGrids;
        }

        /// <summary>
        /// When GroupDetailsBySort is set, EditDetailBubbleViewModel splits the details into sort
        /// and subsort groups, and each subsort group is placed on its own run of sheets. Details
        /// of different groups then never share a new sheet. Otherwise all details fill the sheets
        /// together.
        /// </summary>
        private static List<DetailsGrid> GenerateSheetsAndInsertDetailsFollowingGroupSort(Autodesk.Revit.DB.Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel, List<ViewDraftingModel> notFittedDetails, SortSubSortRowDataModel? sortDataModel = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GenerateSheetsAndInsertDetailsFollowingGroupSort)}");

            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();

            bool isGroupDetails = settingsViewModel.GroupDetailsBySort;

            if (isGroupDetails)
            {
                EditDetailBubbleViewModel viewModel = new EditDetailBubbleViewModel(doc, details, settingsViewModel.SelReferenceProject);
                List<ViewDraftingSortGroup> details_list = new List<ViewDraftingSortGroup>(viewModel.ViewDraftingGroups.ToList());
                foreach (ViewDraftingSortGroup detailsSortGroup in details_list)
                {
                    foreach (ViewDraftingSubsortGroup detailsSubsortGroup in detailsSortGroup.ViewDraftingSubsorts)
                    {
                        // Each group is copied into a new list, so the removals made while placing
                        // affect only that copy.
                        List<ViewDraftingModel> details2 = new List<ViewDraftingModel>(detailsSubsortGroup.DraftingViews.ToList());
                        detailsGrids.AddRange(CreateSheetsAndInsertDetails(doc, details2, settingsViewModel, notFittedDetails, sortDataModel));
                    }
                }
            }
            else
            {
                detailsGrids.AddRange(CreateSheetsAndInsertDetails(doc, details, settingsViewModel, notFittedDetails, sortDataModel));
            }

            return detailsGrids;
        }

        /// <summary>
        /// Places details onto sheets that already exist. For each sort row, the first sheet whose
        /// name and number prefix match the row (or the defaults) is claimed, removed from
        /// existingSheets, and given the row's details. Details whose row found no sheet are held
        /// back from the final pass, which spreads the remaining details over the unclaimed sheets.
        /// </summary>
        public static List<DetailsGrid> InsertDetailsToExistingSheets(Autodesk.Revit.DB.Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel, List<ViewSheet> existingSheets)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(InsertDetailsToExistingSheets)}");

            List<SortSubSortRowDataModel> sortDataList = new List<SortSubSortRowDataModel>(settingsViewModel.SortSubSortRows);
            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();

            if (sortDataList.Any())
            {
                List<ViewDraftingModel> doneDetail = new List<ViewDraftingModel>();
                List<ViewDraftingModel> undoneDetailFromNoExistingSheets = new List<ViewDraftingModel>();

                foreach (SortSubSortRowDataModel sortData in sortDataList)
                {
                    string sheetName = settingsViewModel.DefaultSortSubData.SheetName;
                    string initialNumber = settingsViewModel.DefaultSortSubData.InitialSheetNumber;

                    if (!string.IsNullOrEmpty(sortData.SheetName))
                        sheetName = sortData.SheetName;

                    if (!string.IsNullOrEmpty(sortData.InitialSheetNumber))
                        initialNumber = sortData.InitialSheetNumber;

                    List<ViewSheet> correspondingExistingSheets = new List<ViewSheet>();
                    // Only the first matching sheet is taken per row. Later sheets with the same
                    // name and prefix stay in existingSheets for the leftover pass.
                    foreach (ViewSheet vs in existingSheets)
                    {
                        string number2 = "";
                        string templateSheetNumber = "";
                        string viewSheet = vs.SheetNumber;
                        string letter = "";

                        // As in GetExistingDetailSheets, the variables given as the second ref
                        // receive the non-digit prefix, so sheet and row are compared by prefix.
                        GetNumberAndLetterFromInitialNumber(viewSheet, ref letter, ref number2);

                        string initialNumber2 = initialNumber;
                        letter = "";

                        GetNumberAndLetterFromInitialNumber(initialNumber2, ref letter, ref templateSheetNumber);

                        if (vs.Name.Equals(sheetName) && number2.Equals(templateSheetNumber))
                        {
                            correspondingExistingSheets.Add(vs);
                            break;
                        }
                    }
                    // Removing the claimed sheet here keeps it out of later rows and out of the
                    // leftover pass, even when the row turns out to have no details.
                    existingSheets.RemoveAll(vs => correspondingExistingSheets.Contains(vs));

                    IEnumerable<ViewDraftingModel> detailFiltered = details.Where(detail => string.Compare(detail.ViewSort, sortData.Sort, false) == 0 && string.Compare(detail.ViewSubsort, sortData.SubSort, false) == 0);

                    if (detailFiltered.Any() is false)
                        continue;

                    // These details are not placed now. Excluding them below keeps them off sheets
                    // claimed by other rows.
                    if (correspondingExistingSheets.Any() is false)
                        undoneDetailFromNoExistingSheets.AddRange(detailFiltered.ToList());
                    else
                    {
                        List<ViewDraftingModel> groupOfDetailToInsert = detailFiltered.ToList();

                        doneDetail.AddRange(groupOfDetailToInsert);
                        detailsGrids.AddRange(InsertDetailsToExistingSheetsFollowingGroupSort(doc, groupOfDetailToInsert, settingsViewModel, correspondingExistingSheets, sortData));
                    }
                }

                List<ViewDraftingModel> groupOfNotMatchDetailsToInsert = details.Except(doneDetail, new ViewDraftingModelComparer()).ToList();
                groupOfNotMatchDetailsToInsert = groupOfNotMatchDetailsToInsert.Except(undoneDetailFromNoExistingSheets, new ViewDraftingModelComparer()).ToList();
                if (details.Any())
                    detailsGrids.AddRange(InsertDetailsToExistingSheetsFollowingGroupSort(doc, groupOfNotMatchDetailsToInsert, settingsViewModel, existingSheets));
            }
            else
            {
                detailsGrids.AddRange(InsertDetailsToExistingSheetsFollowingGroupSort(doc, details, settingsViewModel, existingSheets));
            }

            return detailsGrids;
        }

        /// <summary>
        /// Same grouping switch as for new sheets. With grouping on, the group objects are passed
        /// along so that CheckSheetsAndInsertDetails only uses sheets whose current details all
        /// belong to that group.
        /// </summary>
        private static List<DetailsGrid> InsertDetailsToExistingSheetsFollowingGroupSort(Autodesk.Revit.DB.Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel, List<ViewSheet> existingSheets, SortSubSortRowDataModel? sortDataModel = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(InsertDetailsToExistingSheetsFollowingGroupSort)}");

            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();

            bool isGroupDetails = settingsViewModel.GroupDetailsBySort;

            if (isGroupDetails)
            {
                EditDetailBubbleViewModel viewModel = new EditDetailBubbleViewModel(doc, details, settingsViewModel.SelReferenceProject);
                List<ViewDraftingSortGroup> details_list = new List<ViewDraftingSortGroup>(viewModel.ViewDraftingGroups.ToList());
                foreach (ViewDraftingSortGroup detailsSortGroup in details_list)
                {
                    foreach (ViewDraftingSubsortGroup detailsSubsortGroup in detailsSortGroup.ViewDraftingSubsorts)
                    {
                        List<ViewDraftingModel> details2 = new List<ViewDraftingModel>(detailsSubsortGroup.DraftingViews.ToList());
                        detailsGrids.AddRange(CheckSheetsAndInsertDetails(doc, details2, settingsViewModel, existingSheets, sortDataModel, detailsSortGroup, detailsSubsortGroup));
                    }
                }
            }
            else
            {
                detailsGrids.AddRange(CheckSheetsAndInsertDetails(doc, details, settingsViewModel, existingSheets, sortDataModel));
            }

            return detailsGrids;
        }

        /// <summary>
        /// Tries the given sheets in order and places details on each acceptable one until none
        /// remain. A sheet is rejected when grouping is active and it holds a detail from another
        /// sort or subsort. It is also rejected when a sort row is given and the sheet's name or
        /// number prefix differs from the row's, with defaults filling blanks. Every accepted sheet
        /// adds a DetailsGrid to the result, even when nothing more fitted on it.
        /// </summary>
        private static List<DetailsGrid> CheckSheetsAndInsertDetails(Autodesk.Revit.DB.Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel, List<ViewSheet> existingSheets, SortSubSortRowDataModel? sortDataModel = null, ViewDraftingSortGroup? groupSort = null, ViewDraftingSubsortGroup? groupSubsort = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CheckSheetsAndInsertDetails)}");

            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();

            foreach (ViewSheet vs in existingSheets)
            {
                // Checked at the top of each sheet because InsertDetailsIntoGrid removes placed
                // details from this same list.
                if (details.Any() is false)
                    return detailsGrids;

                // Check if existing sheet has all details match having group sort and group subsort
                if (groupSort is not null && groupSubsort is not null && !DoesSheetHaveAllDetailsMatchSortSubsort(doc, vs, groupSort, groupSubsort))
                    continue;

                // Separate groups of details for one sheet
                if (sortDataModel != null)
                {
                    string sheetName = settingsViewModel.DefaultSortSubData.SheetName;
                    string initialNumber = settingsViewModel.DefaultSortSubData.InitialSheetNumber;

                    if (!string.IsNullOrEmpty(sortDataModel.SheetName))
                        sheetName = sortDataModel.SheetName;

                    if (!string.IsNullOrEmpty(sortDataModel.InitialSheetNumber))
                        initialNumber = sortDataModel.InitialSheetNumber;

                    // check existing sheet match sort data
                    if (string.Compare(vs.Name, sheetName, false) != 0 || DoesSheetNumberPrefixMatch(vs, initialNumber) is false)
                    {
                        continue;
                    }
                }

                // Sheet match condition to insert details
                List<Viewport> existingViewPorts = GetViewPorts(doc, vs);
                DetailsGrid detailsGrid = new DetailsGrid(doc, vs, settingsViewModel, existingViewPorts);
                detailsGrids.Add(detailsGrid);

                InsertDetailsIntoGrid(detailsGrid, details);
            }

            return detailsGrids;
        }

        /// <summary>
        /// Compares only the text before the trailing digits of the two numbers, case-sensitively;
        /// here the prefix arrives through the third argument. Example: A-101 and A-230 both give
        /// A- and match, while B-101 does not. Two all-digit numbers both give an empty prefix and
        /// match.
        /// </summary>
        private static bool DoesSheetNumberPrefixMatch(ViewSheet vs, string defaultSheetNumber)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(DoesSheetNumberPrefixMatch)}");

            bool result = true;
            string defaultSheetNumberPrefix = "";
            string initialSheetNumber = defaultSheetNumber;
            string number = "";

            GetNumberAndLetterFromInitialNumber(initialSheetNumber, ref number, ref defaultSheetNumberPrefix);

            var vsSheetNumberPrefix = "";
            string sheetNumber = vs.SheetNumber;
            number = "";

            GetNumberAndLetterFromInitialNumber(sheetNumber, ref number, ref vsSheetNumberPrefix);

            if (string.Compare(vsSheetNumberPrefix, defaultSheetNumberPrefix, false) != 0)
                result = false;

            return result;
        }

        /// <summary>
        /// First-fit placement: for each detail in list order, cells are scanned row by row, and
        /// the detail goes into the first non-full cell where DoesDetailFits accepts it. A detail
        /// that fits nowhere stays in details. Placed details are removed after the loop, because
        /// removing them inside the foreach would break the enumeration.
        /// </summary>
        private static void InsertDetailsIntoGrid(DetailsGrid detailsGrid, List<ViewDraftingModel> details)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(InsertDetailsIntoGrid)}");

            List<ViewDraftingModel> doneDetails = new List<ViewDraftingModel>();

            foreach (ViewDraftingModel detail in details)
            {
                bool canBePlaced = false;

                for (int i = 0; i < detailsGrid.matrixGrid.GetLength(0); i++)
                {
                    if (canBePlaced)
                        break;

                    for (int j = 0; j < detailsGrid.matrixGrid.GetLength(1); j++)
                    {
                        if (canBePlaced)
                            break;

                        CellStatus statusCell = detailsGrid.matrixGrid[i, j];

                        if (statusCell == CellStatus.Full)
                            continue;

                        // The candidate view is set on CurrentDetailProperty before the fit test
                        // and cleared right after it, so the grid holds a view only for the
                        // duration of one test.
                        detailsGrid.CurrentDetailProperty = detail.ViewDrafting;

                        if (detailsGrid.DoesDetailFits(i, j))
                        {
                            detailsGrid.InsertDetails(i, j, detail);
                            doneDetails.Add(detail);

                            // Setting the flag makes both loops break at their next check, which
                            // ends the scan for this detail.
                            canBePlaced = true;
                        }

                        detailsGrid.CurrentDetailProperty = null;
                    }
                }
            }

            if (doneDetails.Any())
            {
                foreach (var viewDraftingModel in doneDetails)
                    details.Remove(viewDraftingModel);
            }
        }

        /// <summary>
        /// True when every view on the sheet has View Sort and View Subsort equal to the group
        /// names, case-sensitively. A missing parameter counts as an empty string. A sheet with no
        /// viewports matches any group.
        /// </summary>
        private static bool DoesSheetHaveAllDetailsMatchSortSubsort(Autodesk.Revit.DB.Document doc, ViewSheet vs, ViewDraftingSortGroup groupSort, ViewDraftingSubsortGroup groupSubsort)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(DoesSheetHaveAllDetailsMatchSortSubsort)}");

            bool matchSortSubsort = true;

            List<ViewSheet> existingSheets = new List<ViewSheet>() { vs };
            List<ViewDraftingModel> existingDetails = GetExistingDetails(doc, existingSheets);

            foreach (var viewDraftingModel in existingDetails)
            {
                string sort = "";
                string subsort = "";
                Parameter? prDetailSort = viewDraftingModel.ViewDrafting.LookupParameter("View Sort");
                if (prDetailSort != null)
                    sort = prDetailSort.AsValueString();
                Parameter? prDetailSubsort = viewDraftingModel.ViewDrafting.LookupParameter("View Subsort");
                if (prDetailSubsort != null)
                    subsort = prDetailSubsort.AsValueString();

                if (string.Compare(sort, groupSort.Name, false) != 0 || string.Compare(subsort, groupSubsort.Name, false) != 0)
                {
                    matchSortSubsort = false;
                    break;
                }
            }

            return matchSortSubsort;
        }

        /// <summary>
        /// Deletes, within one transaction, the viewports on existingSheets whose views are no
        /// longer among details, compared by ViewDraftingModelComparer. The views stay in the
        /// document; only their placement on the sheets is removed. A failure on one viewport is
        /// logged and the rest still run.
        /// </summary>
        public static void RemoveUnusedDetailsFromDetailSheets(Autodesk.Revit.DB.Document doc, List<ViewDraftingModel> details, List<ViewSheet> existingSheets)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(RemoveUnusedDetailsFromDetailSheets)}");

            List<ViewDraftingModel> existingDetails = GetExistingDetails(doc, existingSheets);
            List<ViewDraftingModel> removedDetails = existingDetails.Except(details, new ViewDraftingModelComparer()).ToList();

            if (removedDetails.Any() is false)
                return;

            using (Transaction t = new Transaction(doc, "Delete unused details"))
            {
                t.Start();

                foreach (ViewSheet existingSheet in existingSheets)
                {
                    List<Viewport> existingViewPorts = GetViewPorts(doc, existingSheet);
                    foreach (Viewport existingViewPort in existingViewPorts)
                    {
                        try
                        {
                            Element? detailView = doc.GetElement(existingViewPort.ViewId);
                            // The cast throws for a viewport showing a view that is not a drafting
                            // view; the exception is caught and logged.
                            if (detailView != null && removedDetails.Contains(new ViewDraftingModel((ViewDrafting)detailView), new ViewDraftingModelComparer()))
                                doc.Delete(existingViewPort.Id);
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }
                }

                t.Commit();
            }
        }

        /// <summary>
        /// Without bubbles, returns every viewport on the sheets. With bubbles, drops each viewport
        /// whose View Name equals some bubble's DetailID, so the result holds the viewports no
        /// bubble points to. Viewports lacking View Name are kept.
        /// </summary>
        public static List<Viewport> GetViewPortsInSheets(Autodesk.Revit.DB.Document doc, List<ViewSheet> existingSheets, List<AnnotationSymbol> bubbles = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetViewPortsInSheets)}");

            List<Viewport> existingViewPorts = new List<Viewport>();
            foreach (ViewSheet existingSheet in existingSheets)
            {
                existingViewPorts.AddRange(GetViewPorts(doc, existingSheet));
            }

            if (bubbles == null)
                return existingViewPorts;

            // This list collects the viewports that do have a matching bubble; those are the ones
            // removed below.
            List<Viewport>? viewPortsWithoutMatch = new List<Viewport>();
            foreach (Viewport existingViewPort in existingViewPorts)
            {
                Parameter? prDetailNumber = existingViewPort.LookupParameter("View Name");
                if (prDetailNumber is null)
                    continue;

                List<AnnotationSymbol> bubblesMatch = bubbles.Where(bb => string.Compare(bb.LookupParameter(ParameterNameOfDetailId)?.AsValueString(), prDetailNumber.AsValueString(), false) == 0).ToList();

                if (bubblesMatch.Any() is false)
                    continue;

                viewPortsWithoutMatch.Add(existingViewPort);
            }

            if (viewPortsWithoutMatch.Any())
                existingViewPorts.RemoveAll(vp => viewPortsWithoutMatch.Contains(vp));

            return existingViewPorts;
        }

        /// <summary>
        /// Lists the views placed on the given sheets as ViewDraftingModels, in sheet order and
        /// then viewport order. A viewport whose view is not a ViewDrafting makes the cast throw,
        /// which is logged and skipped.
        /// </summary>
        public static List<ViewDraftingModel> GetExistingDetails(Autodesk.Revit.DB.Document doc, List<ViewSheet> existingSheets)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetExistingDetails)}");

            List<Viewport> existingViewPorts = new List<Viewport>();
            List<ViewDraftingModel> existingDetails = new List<ViewDraftingModel>();
            foreach (ViewSheet existingSheet in existingSheets)
            {
                existingViewPorts.AddRange(GetViewPorts(doc, existingSheet));
            }

            foreach (Viewport existingViewPort in existingViewPorts)
            {
                try
                {
                    Element? detailView = doc.GetElement(existingViewPort.ViewId);
                    if (detailView != null)
                        existingDetails.Add(new ViewDraftingModel((ViewDrafting)detailView));
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }

            return existingDetails;
        }

        /// <summary>
        /// Get view name (ie. detail number) in viewport
        /// </summary>
        /// <param name="doc">Document containing detail on sheets</param>
        /// <param name="viewPorts">Collection of viewport</param>
        /// <param name="getErrorDetails">True to get invalid view dating name. False to get only valid view dating name</param>
        public static List<ViewDraftingModel> GetExistingDetails(Autodesk.Revit.DB.Document doc, List<Viewport> viewPorts, bool getErrorDetails = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetExistingDetails)}");

            List<ViewDraftingModel> existingViewDrafting = new List<ViewDraftingModel>();

            foreach (Viewport viewPort in viewPorts)
            {
                try
                {
                    // Normal mode wraps the placed view exactly as the sheet-based overload does.
                    if (getErrorDetails is false)
                    {
                        Element? detailView = doc.GetElement(viewPort.ViewId);
                        if (detailView != null)
                            existingViewDrafting.Add(new ViewDraftingModel((ViewDrafting)detailView));
                    }
                    else
                    {
                        // Error mode never casts the view. It builds a model flagged HasErrors,
                        // named after the viewport's View Name or InvalidViewName when that
                        // parameter is missing, and copies sort and subsort only when the view
                        // resolves.
                        ViewDraftingModel detailModel = new ViewDraftingModel();
                        detailModel.HasErrors = true;

                        Parameter? prDetailNumber = viewPort.LookupParameter("View Name");
                        string detailNumber = "";
                        if (prDetailNumber is null)
                            detailNumber = InvalidViewName;
                        else
                        {
                            detailNumber = prDetailNumber.AsValueString();
                        }

                        Element? detailView = doc.GetElement(viewPort.ViewId);
                        if (detailView is not null)
                        {
                            detailModel.ViewSort = ProjectTools.GetSortOfViewBySortType(detailView, SortType.ViewSort);
                            detailModel.ViewSubsort = ProjectTools.GetSortOfViewBySortType(detailView, SortType.ViewSubsort);
                        }

                        detailModel.ViewDraftingName = detailNumber;

                        existingViewDrafting.Add(detailModel);
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }

            return existingViewDrafting;
        }

        /// <summary>
        /// True when at least one requested detail is not yet shown on existingSheets, compared by
        /// ViewDraftingModelComparer. Details that were only removed do not count.
        /// </summary>
        public static bool AreNewDetailsAdded(Autodesk.Revit.DB.Document doc, List<ViewDraftingModel> details, List<ViewSheet> existingSheets)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(AreNewDetailsAdded)}");

            bool detailsAdded = false;

            List<ViewDraftingModel> existingDetails = GetExistingDetails(doc, existingSheets);
            IEnumerable<ViewDraftingModel> addedDetails = details.Except(existingDetails, new ViewDraftingModelComparer());
            if (addedDetails.Any())
                detailsAdded = true;

            return detailsAdded;
        }

        /// <summary>
        /// Creates a sheet with the given title block type and name, the next free number derived
        /// from initialNumber, and Sheet Sort and Sheet Subsort values where those parameters
        /// exist. The number is chosen before the transaction, from the sheets existing at that
        /// moment. If ViewSheet.Create throws, null is returned. If a later setter throws, the
        /// error is logged and the partly set sheet is still committed and returned.
        /// </summary>
        public static ViewSheet CreateSheet(Autodesk.Revit.DB.Document doc, ElementId titleBlockId, string name, string initialNumber, string sort, string subsort)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CreateSheet)}");

            ViewSheet vs = null;
            string sheetNumber = GetNewSheetNumber(doc, initialNumber);

            using (Transaction t = new Transaction(doc, "Create new detail sheet"))
            {
                t.Start();
                try
                {
                    vs = ViewSheet.Create(doc, titleBlockId);
                    vs.Name = name;
                    vs.SheetNumber = sheetNumber;

                    Parameter? prDetailSort = vs.LookupParameter("Sheet Sort");
                    if (prDetailSort != null)
                        prDetailSort.Set(sort);

                    Parameter? prDetailSubsort = vs.LookupParameter("Sheet Subsort");
                    if (prDetailSubsort != null)
                        prDetailSubsort.Set(subsort);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }

                // Commit runs even after a caught exception, keeping whatever was created.
                t.Commit();
            }
            return vs;
        }

        /// <summary>
        /// Keeps creating sheets until details is empty. Each new sheet gets a DetailsGrid, details
        /// too big for an empty sheet move to nonFittedDetails, and the rest are placed first-fit,
        /// which removes them from details. A sheet that ends up with no viewport is deleted again.
        /// Sort and subsort always come from the defaults; a sort row only changes the sheet name
        /// and initial number.
        /// </summary>
        private static List<DetailsGrid> CreateSheetsAndInsertDetails(Autodesk.Revit.DB.Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel, List<ViewDraftingModel> nonFittedDetails, SortSubSortRowDataModel? sortDataModel = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CreateSheetsAndInsertDetails)}");

            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();

            while (details.Any())
            {
                string sheetName = settingsViewModel.DefaultSortSubData.SheetName;
                string initialNumber = settingsViewModel.DefaultSortSubData.InitialSheetNumber;
                ElementId id = settingsViewModel.SelTemplateSheet.Id;
                HandleMissingTemplateSheetDuringLotJob(doc, settingsViewModel, ref id);
                string sort = settingsViewModel.DefaultSortSubData.Sort;
                string subsort = settingsViewModel.DefaultSortSubData.SubSort;

                if (sortDataModel is not null)
                {
                    if (!string.IsNullOrEmpty(sortDataModel.SheetName))
                        sheetName = sortDataModel.SheetName;

                    if (!string.IsNullOrEmpty(sortDataModel.InitialSheetNumber))
                        initialNumber = sortDataModel.InitialSheetNumber;
                }

                ViewSheet vs = CreateSheet(doc, id, sheetName, initialNumber, sort, subsort);
                // Failure to create a sheet ends the loop, leaving the unplaced details in the
                // list.
                if (vs is null)
                    break;

                DetailsGrid detailsGrid = new DetailsGrid(doc, vs, settingsViewModel);
                detailsGrids.Add(detailsGrid);

                // The fit check runs on each new, empty grid before placement. An oversized detail
                // is therefore taken out instead of being retried on every new sheet.
                RemoveNonFittingDetailsFromGrid(detailsGrid, details, nonFittedDetails);
                InsertDetailsIntoGrid(detailsGrid, details);

                // The sheet's actual viewports are checked, so a sheet on which nothing was placed
                // is removed.
                List<Viewport> existViewports = GetViewPorts(doc, vs);
                if (existViewports.Any() is false)
                {
                    using (Transaction t = new Transaction(doc, "Clean up blank sheet"))
                    {
                        t.Start();
                        doc.Delete(vs.Id);
                        t.Commit();
                    }
                }
            }

            return detailsGrids;
        }

        /// <summary>
        /// Tests each detail at cell 0,0 of the fresh grid and adds the failures to
        /// notFittedDetails, then removes every entry of that list from details. notFittedDetails
        /// can already hold details from earlier groups; List.Remove ignores items that are absent.
        /// </summary>
        private static void RemoveNonFittingDetailsFromGrid(DetailsGrid detailsGrid, List<ViewDraftingModel> details, List<ViewDraftingModel> notFittedDetails)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(RemoveNonFittingDetailsFromGrid)}");

            foreach (ViewDraftingModel detail in details)
            {
                detailsGrid.CurrentDetailProperty = detail.ViewDrafting;

                if (detailsGrid.DoesDetailFits(0, 0) is false)
                    notFittedDetails.Add(detail);

                detailsGrid.CurrentDetailProperty = null;
            }

            if (notFittedDetails.Any())
            {
                foreach (var notFittedDetail in notFittedDetails)
                    details.Remove(notFittedDetail);
            }
        }

        /// <summary>
        /// Measures details by placing them all on a temporary sheet at the origin and reading each
        /// viewport's box outline, then returns new models ordered by outline diagonal, largest
        /// first. Details that could not be placed are missing from the result: a null viewport
        /// marks its detail IsEmpty, and an exception is only logged. The temporary sheet is
        /// deleted afterwards, taking its viewports with it.
        /// </summary>
        public static List<ViewDraftingModel> SortDetailsByDescendingDiagonalLength(Autodesk.Revit.DB.Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(SortDetailsByDescendingDiagonalLength)}");

            List<ViewDraftingModel> detailsSort;

            List<ViewDraftingModel> sorteddetails = new List<ViewDraftingModel>();

            ElementId id = settingsViewModel.SelTemplateSheet.Id;
            HandleMissingTemplateSheetDuringLotJob(doc, settingsViewModel, ref id);

            // The temporary sheet takes a real number derived from the default initial number. The
            // number is freed again when the sheet is deleted.
            ViewSheet vs = CreateSheet(doc, id, "GarbeRen.TemporarySheet", settingsViewModel.DefaultSortSubData.InitialSheetNumber, settingsViewModel.DefaultSortSubData.Sort, settingsViewModel.DefaultSortSubData.SubSort);

            // If the temporary sheet cannot be made, the result is empty, so CollectDetails treats
            // every detail as excluded.
            if (vs is null)
                detailsSort = sorteddetails;
            else
            {
                XYZ position = new XYZ();
                List<Viewport> existViewports = new List<Viewport>();

                using (Transaction t = new Transaction(doc, "Insert temporary details"))
                {
                    t.Start();
                    foreach (ViewDraftingModel detail in details)
                    {
                        try
                        {
                            // All viewports share one position, since only their sizes matter
                            // here.
                            Viewport? viewPort = Viewport.Create(doc, vs.Id, detail.ViewDrafting.Id, position);
                            if (viewPort is not null)
                                existViewports.Add(viewPort);
                            else
                            {
                                detail.IsEmpty = true;
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }

                    t.Commit();
                }

                // Sort the detail drafting views by descending diagonal length
                var ordereditems = existViewports.Where(vp => vp != null)
                    .Select(vp => new { vp, bo = vp.GetBoxOutline() })
                    .OrderByDescending(a => a.bo.GetDiagonalLength());
                // Example: outlines with diagonals 3, 7 and 5 give the views in the order 7, 5, 3.
                // The view of each viewport is then cast to ViewDrafting.
                var targDetails = ordereditems.Select(a => doc.GetElement(a.vp.ViewId));

                List<ViewDrafting> sortedViews = new List<ViewDrafting>(targDetails.Cast<ViewDrafting>().ToList());

                foreach (ViewDrafting viewDrafting in sortedViews)
                    sorteddetails.Add(new ViewDraftingModel(viewDrafting));

                using (Transaction t = new Transaction(doc, "Clean up temporary sheet"))
                {
                    t.Start();
                    doc.Delete(vs.Id);
                    t.Commit();
                }

                detailsSort = sorteddetails;
            }

            return detailsSort;
        }

        /// <summary>
        /// Keeps the given id when doc has a title block type whose family name and type name equal
        /// those of the selected template, case-sensitively. Otherwise it overwrites the id with
        /// the first title block type from ProjectTools.GetTitleBlocks. The resolved id is both
        /// written through ref and returned, and the callers use the ref.
        /// </summary>
        public static ElementId HandleMissingTemplateSheetDuringLotJob(Autodesk.Revit.DB.Document doc, DetailSettingsViewModel settingsViewModel, ref ElementId selTemplateSheetElementId)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(HandleMissingTemplateSheetDuringLotJob)}");

            List<FamilySymbol> titleBlocks = ProjectTools.GetTitleBlocks(doc);
            IEnumerable<FamilySymbol> matchTitleBlocks = titleBlocks.Where(ts => string.Compare(ts.FamilyName, settingsViewModel.SelTemplateSheet.FamilyName, false) == 0 && string.Compare(ts.Name, settingsViewModel.SelTemplateSheet.Name, false) == 0);
            if (matchTitleBlocks.Any() is false)
                selTemplateSheetElementId = titleBlocks.FirstOrDefault().Id;

            return selTemplateSheetElementId;
        }

        /// <summary>
        /// Same rule for the viewport title type, matched on type name alone.
        /// </summary>
        public static ElementId HandleMissingViewportTitleDuringLotJob(Autodesk.Revit.DB.Document doc, DetailSettingsViewModel settingsViewModel, ref ElementId selViewportTitleElementId)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(HandleMissingViewportTitleDuringLotJob)}");

            List<ElementType> viewTitles = ProjectTools.GetViewTitles(doc);
            IEnumerable<ElementType> matchViewTitles = viewTitles.Where(vt => string.Compare(vt.Name, settingsViewModel.SelTemplateViewTitle.Name, false) == 0);
            if (matchViewTitles.Any() is false)
                selViewportTitleElementId = viewTitles.FirstOrDefault().Id;

            return selViewportTitleElementId;
        }

        /// <summary>
        /// Finds the first unused sheet number built from the initial number's prefix and an
        /// incremented serial, padded to the digit count of the initial serial. Existing numbers
        /// are compared case-insensitively. Example: initial A-098 with A-098 and A-099 already
        /// present gives A-100.
        /// </summary>
        private static string GetNewSheetNumber(Autodesk.Revit.DB.Document doc, string initialNumber)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetNewSheetNumber)}");

            string? newSheetNumber = "";

            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector.OfClass(typeof(ViewSheet));

            string number = "";
            var letter = "";

            GetNumberAndLetterFromInitialNumber(initialNumber, ref number, ref letter);

            int availableSerial = 0;
            bool found = false;
            int num = 0;

            while (found is false)
            {
                string serial = "";
                // A number without digits gives an empty first serial, so the prefix alone is
                // tried first. Later attempts parse the substitute 1 plus the attempt count, so
                // for A the candidates run A, A2, A3.
                if (int.TryParse(number, out num))
                {
                    num += availableSerial;
                    // The D format with the original length keeps leading zeros, so 7 with length
                    // 3 becomes 007. A larger value simply grows wider.
                    serial = num.ToString($"D{number.Length}");
                }
                else
                {
                    number = "1";
                }

                newSheetNumber = letter + serial;

                // The collector is enumerated again on each attempt, so the cost grows with
                // attempts times sheets.
                IEnumerable<ViewSheet> matchSheets = collector.Select(vs => vs as ViewSheet).Where(vs => string.Compare(vs.SheetNumber.ToLower(), newSheetNumber.ToLower(), false) == 0);

                if (matchSheets.Any() is false)
                    found = true;

                availableSerial += 1;
            }

            return newSheetNumber;
        }

        /// <summary>
        /// Splits a sheet number at its last run of digits: trailing non-digits are skipped, that
        /// digit run goes into number, and everything before it into letter. Anything after the
        /// digits is dropped. Examples: A-101 gives A- and 101, A101b gives A and 101, 123 gives an
        /// empty letter, and AB or an empty string give two empty strings. Callers pass the two ref
        /// arguments in differing orders, which decides which variable receives which part.
        /// </summary>
        private static void GetNumberAndLetterFromInitialNumber(string initialNumber, ref string number, ref string letter)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetNumberAndLetterFromInitialNumber)}");

            number = "";
            letter = "";

            int i = initialNumber.Length - 1;

            for (; i >= 0 && !char.IsDigit(initialNumber[i]); i--) { }

            for (; i >= 0 && char.IsDigit(initialNumber[i]); i--) number = initialNumber[i] + number;

            if (i >= 0)
                letter = initialNumber[..(i + 1)];
        }

        /// <summary>
        /// Writes each detail's placement back into its bubbles. For a bubble with all three
        /// parameters, the first viewport from the grids whose view in destinationDoc is named as
        /// its DetailID supplies Sheet Number and Detail Number. These are copied into the bubble's
        /// SheetNumber and ViewPortNumber. All writes share one transaction on sourceDoc, and a
        /// failing bubble is logged and skipped.
        /// </summary>
        public static void AnnotateSheetNumbersForDetailBubbles(Autodesk.Revit.DB.Document sourceDoc, Autodesk.Revit.DB.Document destinationDoc, List<DetailsGrid> detailsGrids, List<ViewDraftingModel> details)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(AnnotateSheetNumbersForDetailBubbles)}");

            List<Viewport> viewPorts;

            using (Transaction t = new Transaction(sourceDoc, "Update Detail Bubbles"))
            {
                t.Start();
                // View names are resolved in destinationDoc while the bubbles are written in
                // sourceDoc, so the two may be different documents.
                viewPorts = detailsGrids.SelectMany(obj => obj.viewPorts).ToList();

                foreach (ViewDraftingModel detail in details)
                {
                    foreach (DetailBubbleModel bb in detail.DetailBubbles)
                    {
                        try
                        {
                            AnnotationSymbol annotationSymbol = bb.AnnoSym;

                            Parameter prDetailId = annotationSymbol.LookupParameter(ParameterNameOfDetailId);
                            Parameter prSheetNumber = annotationSymbol.LookupParameter(ParameterNameOfSheetNumber);
                            Parameter prViewPortNumber = annotationSymbol.LookupParameter(ParameterNameOfViewPortNumber);
                            if (prDetailId is not null && prSheetNumber is not null && prViewPortNumber is not null)
                            {
                                string detailId = prDetailId.AsValueString();
                                var targViewports = viewPorts.Where(vp => string.Compare(destinationDoc.GetElement(vp.ViewId).Name, detailId, false) == 0);

                                Viewport viewport = targViewports.FirstOrDefault();
                                Parameter prDetailNumber = viewport.LookupParameter("Detail Number");
                                Parameter prViewPortSheetNumber = viewport.LookupParameter("Sheet Number");

                                // Assign detail and sheet number
                                if (prDetailNumber is not null && prViewPortSheetNumber is not null)
                                {
                                    prSheetNumber.Set(prViewPortSheetNumber.AsValueString());
                                    prViewPortNumber.Set(prDetailNumber.AsValueString());
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }
                }

                t.Commit();
            }
        }

        /// <summary>
        /// Removes from details, and returns, those that Viewport.CanAddViewToSheet rejects for a
        /// temporary sheet made from the template; the sheet is deleted afterwards. Returns an
        /// empty list when there are no details. Returns null, leaving details unchanged, when the
        /// temporary sheet cannot be created.
        /// </summary>
        public static List<ViewDraftingModel> FilterUsedDetails(Autodesk.Revit.DB.Document doc, List<ViewDraftingModel> details, DetailSettingsViewModel settingsViewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(FilterUsedDetails)}");

            List<ViewDraftingModel> nonFittedDetails = new List<ViewDraftingModel>();

            if (details.Any() is false)
                return nonFittedDetails;

            ElementId id = settingsViewModel.SelTemplateSheet.Id;
            HandleMissingTemplateSheetDuringLotJob(doc, settingsViewModel, ref id);

            ViewSheet vs = CreateSheet(doc, id, "GarbeRen.TemporarySheet", settingsViewModel.DefaultSortSubData.InitialSheetNumber, settingsViewModel.DefaultSortSubData.Sort, settingsViewModel.DefaultSortSubData.SubSort);

            if (vs is null)
                return null;
            else
            {
                XYZ position = new XYZ();
                List<ViewDraftingModel> removedDetails = new List<ViewDraftingModel>();

                foreach (ViewDraftingModel detail in details)
                {
                    // CanAddViewToSheet only asks whether placement is allowed, so no viewport is
                    // created. It returns false, for example, for a view already placed on a
                    // sheet.
                    if (Viewport.CanAddViewToSheet(doc, vs.Id, detail.ViewDrafting.Id) is false)
                    {
                        nonFittedDetails.Add(detail);
                        removedDetails.Add(detail);
                    }
                }

                if (removedDetails.Any())
                {
                    foreach (var removedDetail in removedDetails)
                        details.Remove(removedDetail);
                }

                using (Transaction t = new Transaction(doc, "Clean up temporary sheet"))
                {
                    t.Start();
                    doc.Delete(vs.Id);
                    t.Commit();
                }

                return nonFittedDetails;
            }
        }

        /// <summary>
        /// Resolves the sheet's viewport ids in doc and keeps those that are Viewport elements. A
        /// sheet without viewports returns an empty list early.
        /// </summary>
        public static List<Viewport> GetViewPorts(Autodesk.Revit.DB.Document doc, ViewSheet sheet)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetViewPorts)}");

            List<Viewport> viewports = new List<Viewport>();
            ICollection<ElementId> viewportIds = sheet.GetAllViewports();
            if (viewportIds.Any() is false)
                return viewports;

            foreach (var viewportId in viewportIds)
            {
                Viewport? viewPort = doc.GetElement(viewportId) as Viewport;
                if (viewPort != null)
                    viewports.Add(viewPort);
            }
            return viewports;
        }

        /// <summary>
        /// Deletes, in one transaction, each given sheet that has no viewports left. The list
        /// itself is not changed, so afterwards it still contains the deleted sheets.
        /// </summary>
        public static void CleanupBlankDetailSheets(Autodesk.Revit.DB.Document doc, List<ViewSheet> existingSheets)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CleanupBlankDetailSheets)}");

            using (Transaction t = new Transaction(doc, "Delete blank detail sheets"))
            {
                t.Start();
                foreach (ViewSheet existingSheet in existingSheets)
                {
                    List<Viewport> viewPorts = GetViewPorts(doc, existingSheet);

                    if (viewPorts.Any())
                        continue;

                    try
                    {
                        doc.Delete(existingSheet.Id);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                }

                t.Commit();
            }
        }

        /// <summary>
        /// Refreshes bubbles that point at viewports already placed. For every viewport with View
        /// Name, Detail Number and Sheet Number, the bubbles whose DetailID equals the View Name
        /// get its detail and sheet numbers. Both lists are then pruned in place: updated and
        /// failed bubbles leave bubbles, and matched viewports leave existingViewPorts, so only
        /// unmatched items remain for the caller.
        /// </summary>
        public static void UpdateDetailBubblesInformation(Autodesk.Revit.DB.Document doc, List<AnnotationSymbol> bubbles, List<Viewport> existingViewPorts)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(UpdateDetailBubblesInformation)}");

            List<AnnotationSymbol> removedBubblesInformation = new List<AnnotationSymbol>();
            List<AnnotationSymbol> errorBubblesInformation = new List<AnnotationSymbol>();
            List<Viewport> removedViewportsInformation = new List<Viewport>();

            foreach (Viewport existingViewPort in existingViewPorts)
            {
                Parameter? prDetailNumber = existingViewPort.LookupParameter("View Name");
                Parameter? prDetailNumber2 = existingViewPort.LookupParameter("Detail Number");
                Parameter? prSheetNumber = existingViewPort.LookupParameter("Sheet Number");
                if (prDetailNumber is null || prDetailNumber2 is null || prSheetNumber is null)
                    continue;

                // Bubbles are pruned only after the loop, so a bubble matching several viewports
                // is updated by each and ends with the values of the last one.
                List<AnnotationSymbol> matchBubbles = bubbles.Where(bb => string.Compare(bb.LookupParameter(ParameterNameOfDetailId)?.AsValueString(), prDetailNumber.AsValueString(), false) == 0).ToList();

                if (matchBubbles.Any() is false)
                    continue;

                removedViewportsInformation.Add(existingViewPort);
                // Each matched viewport gets its own transaction, committed before the next
                // viewport is examined.
                using (Transaction t = new Transaction(doc, "Update bubbles"))
                {
                    t.Start();

                    foreach (AnnotationSymbol bubble in matchBubbles)
                        UpdateDetailBubbleInformation(prDetailNumber2, prSheetNumber, bubble, removedBubblesInformation, errorBubblesInformation);

                    t.Commit();
                }
            }

            if (removedBubblesInformation.Any())
                bubbles.RemoveAll(bb => removedBubblesInformation.Contains(bb));

            if (errorBubblesInformation.Any())
                bubbles.RemoveAll(bb => errorBubblesInformation.Contains(bb));

            if (removedViewportsInformation.Any())
                existingViewPorts.RemoveAll(vp => removedViewportsInformation.Contains(vp));
        }

        /// <summary>
        /// Copies the viewport's detail number into the bubble's ViewPortNumber and its sheet
        /// number into SheetNumber, setting each only when the display strings differ. It must run
        /// inside an open transaction, as UpdateDetailBubblesInformation provides. The bubble goes
        /// to removedBubbles on success, or to errorBubbles when a Set throws. A bubble lacking any
        /// of the three parameters goes to neither list and so stays in the caller's list.
        /// </summary>
        private static void UpdateDetailBubbleInformation(Parameter prDetailNumber, Parameter prSheetNumber, AnnotationSymbol bubble, List<AnnotationSymbol> removedBubbles, List<AnnotationSymbol>? errorBubbles)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(UpdateDetailBubbleInformation)}");

            Parameter prDetailId = bubble.LookupParameter(ParameterNameOfDetailId);
            Parameter prSheetNumberAnn = bubble.LookupParameter(ParameterNameOfSheetNumber);
            Parameter prViewPortNumber = bubble.LookupParameter(ParameterNameOfViewPortNumber);
            if (prDetailId is null || prSheetNumberAnn is null || prViewPortNumber is null)
                return;

            try
            {
                if (string.Compare(prDetailNumber.AsValueString(), prViewPortNumber.AsValueString(), false) != 0)
                    prViewPortNumber.Set(prDetailNumber.AsValueString());

                if (string.Compare(prSheetNumber.AsValueString(), prSheetNumberAnn.AsValueString(), false) != 0)
                    prSheetNumberAnn.Set(prSheetNumber.AsValueString());

                removedBubbles.Add(bubble);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                errorBubbles.Add(bubble);
            }
        }

        /// <summary>
        /// Resolves the details referenced by bubbles in linkDoc and imports their drafting views
        /// into doc, resetting closedViews to the list of views copied as new. The result is
        /// inverted relative to the import: it is true when ImportDetailsFromRevitLink returned
        /// false (no linked document, or replacement declined) and false when the import went
        /// through.
        /// </summary>
        public static bool ImportDetails(Autodesk.Revit.DB.Document doc, DetailSettingsViewModel viewModel, List<AnnotationSymbol> bubbles, Autodesk.Revit.DB.Document linkDoc, ref List<ViewDrafting>? closedViews, bool IsSolvingProcess = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(ImportDetails)}");

            List<ViewDraftingModel> details = GetDetailsFromSourceDocument(doc, bubbles, linkDoc);

            closedViews = new List<ViewDrafting>();
            bool validBubble = false;
            if (ImportDetailsFromRevitLink(doc, viewModel, details, closedViews, IsSolvingProcess) is false)
                validBubble = true;

            return validBubble;
        }

        /// <summary>
        /// Runs a full detail collection on destinationDoc: resolve details from bubbles, order
        /// them by size, update existing detail sheets, create sheets for what is new, write sheet
        /// and viewport numbers into the bubbles in sourceDoc, and apply template sheet parameters.
        /// Problems are reported as failure messages when isSolvingProcess is set and as message
        /// boxes otherwise. A completion box follows only in the interactive case.
        /// </summary>
        public static void CollectDetails(Autodesk.Revit.DB.Document sourceDoc, Autodesk.Revit.DB.Document destinationDoc, DetailSettingsViewModel viewModel, List<AnnotationSymbol> bubbles, bool isSolvingProcess = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(CollectDetails)}");

            // Bubbles are resolved against destinationDoc itself, so the drafting views they name
            // must already exist there.
            List<ViewDraftingModel> details = new List<ViewDraftingModel>(GetDetailsFromSourceDocument(destinationDoc, bubbles));
            List<ViewDraftingModel> sorteddetails = SortDetailsByDescendingDiagonalLength(destinationDoc, details, viewModel);
            // Details missing from the sorted list are the ones the temporary sheet could not
            // take, either empty or failing placement; they are reported below.
            List<ViewDraftingModel> excludeddetails = details.Except(sorteddetails, new ViewDraftingModelComparer()).ToList();
            List<ViewDraftingModel> nonFittedDetails = new List<ViewDraftingModel>();
            List<DetailsGrid> detailsGrids = new List<DetailsGrid>();
            List<ViewSheet> existingSheets = GetExistingDetailSheets(destinationDoc, viewModel);

            if (existingSheets.Any())
            {
                // Existing sheets are first cleared of details no longer referenced, then filled
                // with new ones, and then emptied sheets are deleted. This order lets a sheet that
                // lost all its details be removed.
                RemoveUnusedDetailsFromDetailSheets(destinationDoc, details, existingSheets);

                if (AreNewDetailsAdded(destinationDoc, sorteddetails, existingSheets))
                    detailsGrids.AddRange(InsertDetailsToExistingSheets(destinationDoc, sorteddetails, viewModel, existingSheets));

                CleanupBlankDetailSheets(destinationDoc, existingSheets);
            }

            // FilterUsedDetails removes from sorteddetails any view that cannot go on a sheet,
            // before new sheets are generated.
            List<ViewDraftingModel> nonFilteredDetails = FilterUsedDetails(destinationDoc, sorteddetails, viewModel);

            // Because sorteddetails runs from largest to smallest diagonal, first-fit placement
            // handles big details before small ones.
            detailsGrids.AddRange(GenerateSheetsAndInsertDetails(destinationDoc, sorteddetails, viewModel, nonFittedDetails));

            // The full details list is passed, so every bubble it carries is looked up among the
            // grids of this run.
            AnnotateSheetNumbersForDetailBubbles(sourceDoc, destinationDoc, detailsGrids, details);

            SetDetailSheetsParameters(destinationDoc, viewModel);

            if (nonFittedDetails.Any())
            {
                string message1 = "The following details could not be inserted due to size mismatch:";
                foreach (var nonFittedDetail in nonFittedDetails)
                    message1 += "\r\n" + $"- Detail Name: {nonFittedDetail.ViewDraftingName}";

                if (isSolvingProcess)
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", $"Error collecing details : {message1}"));
                else
                    System.Windows.MessageBox.Show(message1, "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
            }

            bool invalidBubbles = false;

            if (excludeddetails.Any())
            {
                StringBuilder sb = new StringBuilder();

                // Excluded details flagged IsEmpty are reported as empty and taken out of the
                // list. The ones left failed placement and are reported as already on sheets.
                List<ViewDraftingModel> nonFilteredDetails2 = excludeddetails.Where(vdm => vdm.IsEmpty).ToList();

                bool hasEmptyDetail = false;

                if (nonFilteredDetails2.Any())
                {
                    sb.AppendLine("The following details are empty:");
                    foreach (var nonFilteredDetail in nonFilteredDetails2)
                    {
                        sb.AppendLine($"- Detail Name: {nonFilteredDetail.ViewDraftingName}");
                        excludeddetails.Remove(nonFilteredDetail);
                    }

                    hasEmptyDetail = true;
                }

                bool hasDetailAlreadyExisted = false;

                if (excludeddetails.Any())
                {
                    if (hasEmptyDetail)
                        sb.AppendLine();

                    sb.AppendLine("The following details are already placed on sheets:");
                }

                foreach (var nonFilteredDetail in excludeddetails)
                {
                    // The InvalidViewName group is not listed by name; it only triggers the
                    // separate invalid-id message.
                    if (string.Compare(nonFilteredDetail.ViewDraftingName, InvalidViewName) == 0)
                    {
                        invalidBubbles = true;
                    }
                    else
                    {
                        sb.AppendLine($"- Detail Name: {nonFilteredDetail.ViewDraftingName}");
                        hasDetailAlreadyExisted = true;
                    }
                }

                // The combined text is reported only when it lists at least one detail.
                if (hasDetailAlreadyExisted || hasEmptyDetail)
                    if (isSolvingProcess)
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", $"Error collecing details : {sb.ToString()}"));
                    else
                        System.Windows.MessageBox.Show(sb.ToString(), "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
            }

            if (invalidBubbles)
            {
                string message3 = "There are bubbles assigned invalid detail id.";
                if (isSolvingProcess)
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", $"Error collecing details : {message3}"));
                else
                    System.Windows.MessageBox.Show(message3, "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
            }

            // The completion box appears whether or not any warnings were shown above.
            if (isSolvingProcess is false)
                System.Windows.MessageBox.Show(
                    string.Format("The command has completed successfully.\r\n" +
                    "Details have been collected and sheets have been generated according to the specified criteria.\r\n\r\n" +
                    "You can now review the generated sheets and make any necessary adjustments."),
                    "GarbeRen",
                    System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);
        }

        /// <summary>
        /// Applies the parameter entries of the first TemplateSheetDetailsFile whose
        /// TemplateSheetUniqueId equals the resolved title block's UniqueId to every current detail
        /// sheet. Each entry runs in its own transaction across all sheets. A sheet lacking the
        /// parameter, or a Set that throws, is logged and skipped. Nothing happens without a
        /// matching file or without detail sheets.
        /// </summary>
        private static void SetDetailSheetsParameters(Autodesk.Revit.DB.Document destinationDoc, DetailSettingsViewModel viewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(SetDetailSheetsParameters)}");

            ElementId id = viewModel.SelTemplateSheet.Id;
            HandleMissingTemplateSheetDuringLotJob(destinationDoc, viewModel, ref id);

            FamilySymbol titleBlock = (FamilySymbol)destinationDoc.GetElement(id);

            List<TemplateSheetDetailsFile> files = viewModel.TemplateSheetDetailsFiles.Where(tsdf => string.Compare(titleBlock.UniqueId, tsdf.TemplateSheetUniqueId) == 0).ToList();

            if (files.Any() is false)
                return;

            // Detail sheets are collected again here, so sheets created earlier in this run are
            // included.
            List<ViewSheet> existingSheets = GetExistingDetailSheets(destinationDoc, viewModel);

            if (existingSheets.Any() is false)
                return;

            ObservableCollection<TemplateSheetDetailsCategory> categories = files[0].TemplateSheetDetails;

            List<TemplateSheetDetailsEntry> parameters = categories.SelectMany(category => category.Entries).ToList();

            foreach (var parameter in parameters)
            {
                using (Transaction t = new Transaction(destinationDoc, "Update Sheet Parameters"))
                {
                    t.Start();
                    foreach (var existingSheet in existingSheets)
                    {
                        try
                        {
                            Parameter? p = existingSheet.LookupParameter(parameter.Name);
                            p.Set(parameter.Value);
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }
                    t.Commit();
                }
            }
        }

        /// <summary>
        /// Appends -1 when the last character is not numeric, so the result ends in digits for
        /// GetNumberAndLetterFromInitialNumber to find. Examples: A becomes A-1, A3 is unchanged,
        /// and an empty string becomes -1.
        /// </summary>
        public static string DefaultSheetNumber(string input)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(DefaultSheetNumber)}");

            if (Microsoft.VisualBasic.Information.IsNumeric(Microsoft.VisualBasic.Strings.Right(input, 1)) is false)
                input += "-1";
            return input;
        }

        /// <summary>
        /// Finds every bubble whose DetailID is empty and hands them to
        /// ReviewDetailAssociationsViewModel.RemoveSelElements with forDeleting set. Bubbles with a
        /// filled id are untouched.
        /// </summary>
        public static void RemoveUnusedDetailBubbles(Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(RemoveUnusedDetailBubbles)}");

            var bubbles = GetDetailBubbles(doc, true);

            var undetailedBubbles = bubbles.Where(bb => string.IsNullOrEmpty(bb.LookupParameter(ParameterNameOfDetailId)?.AsValueString())).ToList();

            if (undetailedBubbles.Any())
            {
                ReviewDetailAssociationsViewModel viewModel = new ReviewDetailAssociationsViewModel(doc, undetailedBubbles, new List<Viewport>());
                bool forDeleting = true;
                viewModel.RemoveSelElements(forDeleting);
            }
        }

        /// <summary>
        /// Opens the file named by the destination project's FileName plus .rvt inside the project
        /// directory derived from the settings file path, activates it, and returns the now active
        /// document.
        /// </summary>
        public static Autodesk.Revit.DB.Document OpenAndActivateDestinationProject(UIApplication uiapp, string lspecfile, DetailSettingsViewModel viewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(OpenAndActivateDestinationProject)}");

            Autodesk.Revit.DB.Document masterdoc;

            DirectoryInfo projDir = GarbeRenDefaults.GetProjectDir(lspecfile);
            try
            {
                // On failure null is returned.
                uiapp.OpenAndActivateDocument(projDir.FullName + @"\" + viewModel.SelDestinationProject.FileName + ".rvt");
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                masterdoc = null;
                return masterdoc;
            }

            // The active UI document is read after the call; when OpenAndActivateDocument
            // succeeded, this is the file just opened.
            masterdoc = uiapp.ActiveUIDocument.Document;
            return masterdoc;
        }

        /// <summary>
        /// Opens the destination .rvt in the background without activating it. When the file does
        /// not exist, the active document is returned instead. An exception while opening is logged
        /// and yields null.
        /// </summary>
        public static Autodesk.Revit.DB.Document OpenDestinationProject(UIApplication uiapp, string lspecfile, DetailSettingsViewModel viewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(OpenDestinationProject)}");

            DirectoryInfo projDir = GarbeRenDefaults.GetProjectDir(lspecfile);
            Autodesk.Revit.DB.Document doc = default;

            try
            {
                if (File.Exists(projDir.FullName + @"\" + viewModel.SelDestinationProject.FileName + ".rvt"))
                    doc = uiapp.Application.OpenDocumentFile(projDir.FullName + @"\" + viewModel.SelDestinationProject.FileName + ".rvt");
                else
                {
                    return uiapp.ActiveUIDocument.Document;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            return doc;
        }

        /// <summary>
        /// Walks the project files listed in the settings file, opening each in turn, and returns
        /// the first one with a Revit link whose FilePath equals the stored ReferenceProject,
        /// compared case-sensitively. Each non-matching document is closed again through
        /// SolveTools.CloseCurrentDocument, with the initially active document passed along; the
        /// matching one stays open. Returns null when no file matches.
        /// </summary>
        public static Autodesk.Revit.DB.Document GetMasterCoordinationModel(UIApplication app, string lspecfile)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(GetMasterCoordinationModel)}");

            Autodesk.Revit.DB.Document activeDoc = app.ActiveUIDocument.Document;
            Autodesk.Revit.DB.Document masDoc = null;

            List<GarbeRen.Common.Models.RevitProjectFile> revitProjectFiles = GarbeRenXml.GetRevitProjectFiles(lspecfile);

            DirectoryInfo projDir = GarbeRenDefaults.GetProjectDir(lspecfile);

            foreach (GarbeRen.Common.Models.RevitProjectFile revitProjectFile in revitProjectFiles)
            {
                ProjectTools.UpdateRevitProjectFileStatus(revitProjectFile, projDir);
                // The status update runs before this check, so the file after a match is also
                // refreshed before the loop breaks.
                bool openResult = masDoc != null;
                if (openResult)
                {
                    break;
                }

                Autodesk.Revit.DB.Document projDoc = ProjectTools.OpenRevitProjectFile(app, revitProjectFile);

                List<RevitLinkModel> revitLinks = ProjectTools.GetRevitLinks(projDoc);
                // The settings are reread for every project file.
                DetailSettingsModel setting = GetDetailSettings(lspecfile);

                foreach (RevitLinkModel ln in revitLinks)
                {
                    if (string.Compare(ln.FilePath, setting.ReferenceProject, false) == 0)
                    {
                        masDoc = projDoc;
                        break;
                    }
                }

                openResult = masDoc != null;
                if (!openResult)
                    SolveTools.CloseCurrentDocument(app, activeDoc, projDoc);
            }

            return masDoc;

        }

        /// <summary>
        /// Adds the detail sheets to each target print sheet set and reorders the set through
        /// SheetOrdering.BuildDesiredOrder. position and afterSheetNumber apply unless
        /// settingsBySheetSetName holds an entry for that set's name. Each set is handled in its
        /// own transaction, and a failure is logged while the next set still runs. Null or empty
        /// inputs return before anything is changed.
        /// </summary>
        public static void AddDetailSheetsToViewSheetSets(Autodesk.Revit.DB.Document doc, List<ViewSheet> detailSheets, List<ViewSheetSet> targetSheetSets, UIApplication uiApp = null, DetailSheetInsertPosition position = DetailSheetInsertPosition.AtEnd, string afterSheetNumber = "", Dictionary<string, PDFOutputSheetSetSetting> settingsBySheetSetName = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(AddDetailSheetsToViewSheetSets)}");

            if (detailSheets is null || detailSheets.Any() is false) return;
            if (targetSheetSets is null || targetSheetSets.Any() is false) return;

            // While sets are edited, every dialog raised through uiApp is answered with OK. The
            // handler is detached in finally, so it never outlives this call. Without uiApp, no
            // dialogs are suppressed.
            EventHandler<DialogBoxShowingEventArgs> suppressDialog = (object sender, DialogBoxShowingEventArgs args) =>
            {
                Logger.LogDebug($"AddDetailSheetsToViewSheetSets DialogBoxShowing: {args.DialogId}");
                args.OverrideResult((int)Autodesk.Revit.UI.TaskDialogResult.Ok);
            };

            if (uiApp != null)
                uiApp.DialogBoxShowing += suppressDialog;

            try
            {
                foreach (var targetSet in targetSheetSets)
                {
                    try
                    {
                        string sheetSetName = targetSet.Name;
                        DetailSheetInsertPosition resolvedPosition = position;
                        string resolvedAfterSheetNumber = afterSheetNumber;
                        if (settingsBySheetSetName != null)
                        {
                            PDFOutputSheetSetSetting? s = null;

                            // A setting entry replaces both the position and the after-sheet
                            // number. A set without one keeps the method arguments.
                            if (settingsBySheetSetName.TryGetValue(sheetSetName, out s) && s != null)
                            {
                                resolvedPosition = s.InsertPosition;
                                resolvedAfterSheetNumber = s.AfterSheetNumber;
                            }
                        }

                        using (Transaction t = new Transaction(doc, $"Add detail sheets to '{sheetSetName}'"))
                        {
                            t.Start();

                            PrintManager printManager = doc.PrintManager;
                            // The print range is switched to Select and the target is made the
                            // current set, so the edits below apply to this set.
                            printManager.PrintRange = PrintRange.Select;

                            ViewSheetSetting viewSheetSetting = printManager.ViewSheetSetting;
                            viewSheetSetting.CurrentViewSheetSet = targetSet;

                            List<View> existingOrdered = viewSheetSetting.CurrentViewSheetSet.OrderedViewList.ToList();
                            Logger.LogDebug($"Order before update for '{sheetSetName}': {string.Join(", ", existingOrdered.Select(v => (v as ViewSheet)?.SheetNumber))}");

                            // The new ViewSet holds the existing views plus the detail sheets. The
                            // set is taken off automatic before its Views are replaced with it.
                            var views = new ViewSet();
                            foreach (View v in existingOrdered)
                                views.Insert(v);
                            foreach (ViewSheet detailSheet in detailSheets)
                                views.Insert(detailSheet);

                            viewSheetSetting.CurrentViewSheetSet.IsAutomatic = false;
                            viewSheetSetting.CurrentViewSheetSet.Views = views;

                            // Build the desired order and assign it explicitly.
                            List<View> newOrdered = SheetOrdering.BuildDesiredOrder(
                                existingOrdered,
                                detailSheets.Cast<View>().ToList(),
                                resolvedPosition,
                                resolvedAfterSheetNumber,
                                v => (v as ViewSheet)?.SheetNumber,
                                v => v.Id.ToString());

                            // If the built order does not hold exactly as many views as the set
                            // now does, the order is left untouched, but the new membership is
                            // still saved.
                            if (newOrdered.Count != views.Size)
                            {
                                Logger.LogWarning($"Skipping order update for '{sheetSetName}': built {newOrdered.Count} " +
                                    $"views but the set holds {views.Size}");
                            }
                            else
                            {
                                viewSheetSetting.CurrentViewSheetSet.OrderedViewList = newOrdered;
                                Logger.LogDebug($"Order after update for '{sheetSetName}' ({resolvedPosition}): " +
                                    $"{string.Join(", ", newOrdered.Select(v => (v as ViewSheet)?.SheetNumber))}");
                            }

                            // Save persists the changed set. Leaving the using block without
                            // Commit, for example when Save throws, rolls the transaction back.
                            viewSheetSetting.Save();

                            t.Commit();
                        }

                        Logger.LogDebug($"Added {detailSheets.Count} detail sheets to ViewSheetSet '{targetSet.Name}'");
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning($"Failed to add detail sheets to ViewSheetSet '{targetSet.Name}': {ex.Message}");
                    }
                }
            }
            finally
            {
                if (uiApp != null)
                    uiApp.DialogBoxShowing -= suppressDialog;
            }
        }

        /// <summary>
        /// Builds per-set settings from the checked rows that have a name, keyed case-insensitively
        /// so that a later row with the same name overwrites an earlier one. It then adds all
        /// current detail sheets to the lot job sheet sets whose ViewSheetSet name is among those
        /// keys. Every matched set has an entry, so the AtEnd and empty arguments are overridden by
        /// that row's position and after-sheet number.
        /// </summary>
        public static void AddDetailSheetsToSelectedPDFOutputSets(Autodesk.Revit.DB.Document doc, DetailSettingsViewModel viewModel, UIApplication uiApp = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingTools)}.{nameof(AddDetailSheetsToSelectedPDFOutputSets)}");

            Dictionary<string, PDFOutputSheetSetSetting> selectedSetSettings = new Dictionary<string, PDFOutputSheetSetSetting>(StringComparer.OrdinalIgnoreCase);

            foreach (var row in viewModel.AvailablePDFOutputSheetSets)
            {
                if (row.IsChecked is false || string.IsNullOrEmpty(row.SheetSetName))
                    continue;

                // A missing AfterSheetNumber is stored as an empty string.
                selectedSetSettings[row.SheetSetName] = new PDFOutputSheetSetSetting
                {
                    SheetSetName = row.SheetSetName,
                    InsertPosition = row.InsertPosition,
                    AfterSheetNumber = row.AfterSheetNumber ?? string.Empty
                };
            }

            if (selectedSetSettings.Any() is false)
                return;

            List<ViewSheet> detailSheets = GetExistingDetailSheets(doc, viewModel);
            if (detailSheets.Any() is false)
                return;

            List<LotJobSheetSet> allSets = SettingTools.GetLotJobSheetSets(doc);
            List<ViewSheetSet> matchingSets = new List<ViewSheetSet>();

            foreach (LotJobSheetSet lotSet in allSets)
            {
                if (lotSet.ViewSheetSet is null)
                    continue;

                if (selectedSetSettings.ContainsKey(lotSet.ViewSheetSet.Name) is false)
                    continue;

                matchingSets.Add(lotSet.ViewSheetSet);
            }

            if (matchingSets.Any() is false)
                return;

            AddDetailSheetsToViewSheetSets(doc, detailSheets, matchingSets, uiApp, DetailSheetInsertPosition.AtEnd, "", selectedSetSettings);
        }

        #endregion
    }
}
