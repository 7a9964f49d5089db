/*
 * Runs sheet commands on a Revit document: purging, inserting, cloning, editing and deleting
 * sheets and views that carry master-set extensible-storage entities, and rebuilding the grouped
 * sheet list of the quick-sheets panel. A view counts as a master-set view when its element DAO
 * returns a valid entity under the current or the old view schema. Its option-set code and source
 * view name come from a separate data-schema entity, and "???" stands in when either is missing.
 * Insertion fills an InsertSheetView dialog model, then places the checked views in a row from a
 * picked point. Cloning and editing show a CloneSheet dialog and change the document in one
 * transaction. Afterwards they either patch the panel's ViewSheetModel inside its existing
 * SheetSubsortGroup or call RefreshSheets when sort or subsort changed.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Xml.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Holds no state: every member is static and works only on the Document, dialog models and
    /// panel passed in.
    /// </summary>
    public class SheetTools
    {
        #region Methods
        #region Delete Views

        /// <summary>
        /// Deletes non-template plan views that carry a master-set view entity and have no value in
        /// one built-in parameter, after the user confirms the count.
        /// </summary>
        public static void PurgeMasterSetViews(Document doc)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(PurgeMasterSetViews)}");

            var ids = new List<ElementId>();
            var viewCollector = new FilteredElementCollector(doc);
            viewCollector.OfClass(typeof(ViewPlan));
            foreach (ViewPlan view in viewCollector)
            {
                // Templates are never candidates, even when they carry the entity.
                if (view.IsTemplate) continue;

                // Read only for HasValue; InsertViewToActiveSheet disables views for which this
                // same parameter has a value, so only views where it is empty are purged.
                var seqno = view.get_Parameter((BuiltInParameter)(-1005206));
                var elemDao = ElementDaoFactory.Create(view);
                var message = elemDao.GetEntity(SchemaProvider.MasterSetViewSchema());
                // A view tagged under either schema is recognised; the old schema is read only
                // when the current one gives no valid entity.
                if (!message.IsValid())
                    message = elemDao.GetEntity(SchemaProvider.MasterSetViewSchema_Old());

                if (!seqno.HasValue && message.IsValid())
                    ids.Add(view.Id);
            }

            // With nothing to delete, no transaction is opened at all.
            if (ids.Count < 1)
            {
                MessageBox.Show(@"No Master Set views to purge.", @"GarbeRen", MessageBoxButton.OK,
                    MessageBoxImage.Information);
            }
            else if (MessageBox.Show($@"Purge ({ids.Count}) Master Set views?", @"GarbeRen",
                  MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                try
                {
                    // All candidates are deleted in one transaction, so the purge either commits
                    // as a whole or, on an exception, leaves the using block uncommitted and is
                    // only reported and logged.
                    using (var transaction = new Transaction(doc, "Purge unused views"))
                    {
                        transaction.Start();
                        doc.Delete(ids);
                        transaction.Commit();
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(
                        "An error occurred while purging master set views. The error has been logged for further investigation.");
                    Logger.LogWarning(ex);
                }
            }
        }

        #endregion
        #region Insert Views

        /// <summary>
        /// Fills the insert dialog with every master-set view, grouped by option set and by source
        /// view, shows it, then places the checked views on the active sheet starting at a point
        /// the user picks.
        /// </summary>
        public static void InsertViewsToActiveSheet(Document doc, UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(InsertViewsToActiveSheet)}");

            // Placement targets doc.ActiveView, so anything other than a drawing sheet stops here
            // before any collection work.
            if (doc.ActiveView.ViewType != ViewType.DrawingSheet)
            {
                MessageBox.Show(@"Must be active in a sheet.", @"GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            var insertSheetView = new InsertSheetView();
            // The XML is needed to resolve option-set names; an empty path or a missing file
            // aborts with a warning instead of loading.
            var xpath = GarbeRenDefaults.GetGarbeRenXML(doc);
            if (string.IsNullOrWhiteSpace(xpath))
            {
                MessageBox.Show(@"GarbeRen XML file path is not configured.", @"GarbeRen",
                    MessageBoxButton.OK, MessageBoxImage.Warning);
                Logger.LogWarning("GetGarbeRenXML returned null or empty path");
                return;
            }

            if (!File.Exists(xpath))
            {
                MessageBox.Show($@"GarbeRen XML file not found:{Environment.NewLine}{xpath}", @"GarbeRen",
                    MessageBoxButton.OK, MessageBoxImage.Warning);
                Logger.LogWarning($"GarbeRen XML file does not exist: {xpath}");
                return;
            }

            var xdoc = GarbeRenXml.GetXdoc(xpath);
            // Each view is added on its own; one failing view is logged and skipped, so the dialog
            // can still open with the rest.
            var flatViews = CollectValidInsertViews(doc);
            foreach (var iv in flatViews)
                try
                {
                    InsertViewToActiveSheet(insertSheetView, xdoc, iv);
                }
                catch (Exception exe)
                {
                    Logger.LogWarning(exe);
                }

            // The collections are rebuilt sorted only after all views were added, because the
            // adding steps append in collector order.
            insertSheetView.OptionSets =
                new ObservableCollection<OptSet>(insertSheetView.OptionSets.OrderBy(ostTmp => ostTmp.Code));
            insertSheetView.SourceViewGroups = new ObservableCollection<ViewGroup>(
                insertSheetView.SourceViewGroups.OrderBy(vgTmp => vgTmp.Name));
            insertSheetView.SolvedOptionSets =
                new ObservableCollection<SolvedOptionSet>(
                    insertSheetView.SolvedOptionSets.OrderBy(sostTmp => sostTmp.OptionSet.Code));
            // Nested levels are sorted too: groups by Name inside each solved option set, and
            // views by view name inside each group.
            foreach (var sost in insertSheetView.SolvedOptionSets)
            {
                sost.ViewGroups = new ObservableCollection<ViewGroup>(sost.ViewGroups.OrderBy(vgTmp => vgTmp.Name));
                foreach (var vg in sost.ViewGroups)
                    vg.Views = new ObservableCollection<ViewModel>(vg.Views.OrderBy(vmTmp => vmTmp.View.Name));
            }

            // Refresh collections that no longer meet criteria:
            insertSheetView.UpdateFilteredViews();

            // Viewport types are sorted by name after PopulateViewportTypes has picked the
            // selected type, so the selection survives the reordering.
            PopulateViewportTypes(doc, insertSheetView);
            insertSheetView.ViewportTypes = new ObservableCollection<ElementType>(
                insertSheetView.ViewportTypes.OrderBy(et => et.Name));
            // Launch insert view window and insert views on mouse left button down:
            if (insertSheetView.ShowDialog() == true)
            {
                // A null point is treated as a cancel and returns before any transaction starts.
                XYZ pnt = null;
                var startX = 0.0;
                try
                {
                    pnt = UserInput.PickPoint(uidoc, "Left click to place view(s).");
                    if (pnt == null)
                    {
                        Logger.LogDebug("User cancelled point selection.");
                        return;
                    }

                    startX = pnt.X;
                    using (var transaction = new Transaction(doc, "Insert Sheet Views"))
                    {
                        transaction.Start();
                        // pnt is passed by ref because the placement advances it after each view;
                        // the whole row is one undoable transaction.
                        PlaceCheckedViewsOnSheet(doc, insertSheetView, ref pnt);
                        transaction.Commit();
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(
                        "An error occurred while inserting view. The error has been logged for further investigation.");
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>
        /// Returns non-template plan, schedule and section views that carry a master-set view
        /// entity under the current or old schema; other view classes such as legends are never
        /// offered.
        /// </summary>
        private static ObservableCollection<View> CollectValidInsertViews(Document doc)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(CollectValidInsertViews)}");

            var filters = new List<ElementFilter>
            {
                new ElementClassFilter(typeof(ViewPlan)),
                new ElementClassFilter(typeof(ViewSchedule)),
                new ElementClassFilter(typeof(ViewSection))
            };
            var viewCollector = new FilteredElementCollector(doc);
            viewCollector.WherePasses(new LogicalOrFilter(filters));
            var views = new ObservableCollection<View>();
            foreach (View view in viewCollector)
            {
                if (view.IsTemplate) continue;

                var elemDao = ElementDaoFactory.Create(view);
                var message = elemDao.GetEntity(SchemaProvider.MasterSetViewSchema());
                if (!message.IsValid())
                    message = elemDao.GetEntity(SchemaProvider.MasterSetViewSchema_Old());

                if (message.IsValid())
                    views.Add(view);
            }

            return views;
        }

        /// <summary>
        /// Fills the dialog's viewport type list and preselects the document's default viewport
        /// type.
        /// </summary>
        private static void PopulateViewportTypes(Document doc, InsertSheetView v)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(PopulateViewportTypes)}");

            var defaultET =
                (ElementType)doc.GetElement(doc.GetDefaultElementTypeId(ElementTypeGroup.ViewportType));

            var viewportCollector = new FilteredElementCollector(doc);
            viewportCollector.OfClass(typeof(Viewport)).WhereElementIsNotElementType();
            // Valid types can only be read from an existing Viewport instance, so the first one
            // found in the document is used as the source.
            if (viewportCollector.Count() > 0)
            {
                // Farm for viewport types:
                var viewport = (Viewport)viewportCollector.ElementAtOrDefault(0);
                // The default type is selected only if it is among the valid types; otherwise
                // SelViewportType keeps whatever value it had.
                foreach (var etid in viewport.GetValidTypes())
                {
                    var et = (ElementType)doc.GetElement(etid);
                    v.ViewportTypes.Add(et);

                    // Set the default viewport type as the selected viewport type in the list:
                    if (et.Id == defaultET.Id) v.SelViewportType = et;
                }
            }
            else
            {
                // With no viewport in the document, the default type is the only choice offered.
                v.ViewportTypes.Add(defaultET);
                v.SelViewportType = defaultET;
            }
        }

        /// <summary>
        /// Adds one view to the dialog model: as a checked ViewModel under its solved option set
        /// and view group, and as a source-view entry under the source view groups.
        /// </summary>
        private static void InsertViewToActiveSheet(InsertSheetView v, XDocument xdoc, View iv)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(InsertViewToActiveSheet)}");

            var parameter = iv.get_Parameter((BuiltInParameter)(-1005206));
            var parameter2 = iv.get_Parameter((BuiltInParameter)(-1005207));
            var viewModel = new ViewModel(iv);
            viewModel.IsChecked = true;
            // A view whose built-in parameter has a value stays checked but is disabled, and its
            // tooltip joins both parameter strings with " - ".
            if (parameter.HasValue)
            {
                viewModel.IsEnabled = false;
                viewModel.ToolTip = $"{parameter.AsString()} - {parameter2.AsString()}";
            }

            var elemDao = ElementDaoFactory.Create(iv);
            var entity = elemDao.GetEntity(SchemaProvider.MasterSetDataSchema());
            // The option-set code read here decides which SolvedOptionSet the view lands in, so it
            // must be set before the lookup that follows.
            SetViewModelOptionFields(viewModel, entity);
            var solvedOptionSet = GetOrCreateSolvedOptionSet(v, xdoc, viewModel.OptSetCode);
            var viewGroup = GetOrCreateSolvedOptionSetViewGroupAndAddView(solvedOptionSet, iv, viewModel);
            EnsureSourceViewGroupWithViewModel(v, iv, viewModel.SourceViewName);
        }

        /// <summary>
        /// Copies OptionSetCode and SourceViewName from the data-schema entity onto the view model.
        /// </summary>
        public static void SetViewModelOptionFields(ViewModel vm, IEntityDao ent)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(SetViewModelOptionFields)}");

            // A failing read is only logged; the fields then keep whatever they held and fall
            // through to the placeholder checks.
            try
            {
                vm.OptSetCode = InputValidationHelper.GetFieldValue<string>(ent, "OptionSetCode");
                vm.SourceViewName = InputValidationHelper.GetFieldValue<string>(ent, "SourceViewName");
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            // Empty or null values become "???", so grouping and sorting never see a null key.
            if (string.IsNullOrEmpty(vm.OptSetCode)) vm.OptSetCode = "???";
            if (string.IsNullOrEmpty(vm.SourceViewName)) vm.SourceViewName = "???";
        }

        /// <summary>
        /// Finds the view group in the solved option set whose Name equals the view's built-in
        /// parameter string, creating an expanded one if none matches, and appends the view model
        /// to it.
        /// </summary>
        private static ViewGroup GetOrCreateSolvedOptionSetViewGroupAndAddView(SolvedOptionSet sost, View iv,
           ViewModel vm)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(GetOrCreateSolvedOptionSetViewGroupAndAddView)}");

            var seqNo = iv.get_Parameter((BuiltInParameter)(-1012106)).AsString();
            // string.Compare here is culture-sensitive and case-sensitive, so names differing only
            // in case land in separate groups.
            var filtered = sost.ViewGroups.Where(vgTmp => string.Compare(vgTmp.Name, seqNo) == 0);
            ViewGroup vg = null;
            if (filtered.Count() > 0)
            {
                vg = filtered.ElementAtOrDefault(0);
            }
            else
            {
                vg = new ViewGroup(iv);
                vg.IsExpanded = true;
                sost.ViewGroups.Add(vg);
            }

            vg.Views.Add(vm);
            return vg;
        }

        /// <summary>
        /// Keeps one source-view entry per source view name inside the source view group matched by
        /// the same parameter string, adding a new checked group when none exists.
        /// </summary>
        private static void EnsureSourceViewGroupWithViewModel(InsertSheetView v, View iv, string sourceViewName)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(EnsureSourceViewGroupWithViewModel)}");

            var seqNo = iv.get_Parameter((BuiltInParameter)(-1012106)).AsString();
            var filtered1 = v.SourceViewGroups.Where(vgTmp => string.Compare(vgTmp.Name, seqNo) == 0);
            if (filtered1.Count() > 0)
            {
                var vg = filtered1.ElementAtOrDefault(0);
                var filtered2 = vg.Views.Where(vmTmp => string.Compare(vmTmp.ViewTitle, sourceViewName) == 0);
                // Duplicates are skipped: a second view with the same source view name in the same
                // group adds nothing.
                if (filtered2.Count() < 1)
                    vg.Views.Add(new ViewModel
                    {
                        ViewTitle = sourceViewName,
                        IsChecked = true
                    });
            }
            else
            {
                var vg = new ViewGroup(iv);
                vg.IsExpanded = true;
                vg.IsChecked = true;
                vg.Views.Add(new ViewModel
                {
                    ViewTitle = sourceViewName,
                    IsChecked = true
                });
                v.SourceViewGroups.Add(vg);
            }
        }

        /// <summary>
        /// Returns the solved option set for a code, matched case-insensitively, so "ab1" finds an
        /// existing "AB1"; otherwise it creates one from the XML definition.
        /// </summary>
        private static SolvedOptionSet GetOrCreateSolvedOptionSet(InsertSheetView v, XDocument xdoc, string optSetCode)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(GetOrCreateSolvedOptionSet)}");

            var filtered1 = v.SolvedOptionSets.Where(sostTmp =>
                string.Compare(sostTmp.OptionSet.Code.ToLower(), optSetCode.ToLower()) == 0);
            SolvedOptionSet sost = null;
            if (filtered1.Count() > 0)
            {
                sost = filtered1.ElementAtOrDefault(0);
            }
            else
            {
                var os = GarbeRenXml.GetOptSet(xdoc, new OptSet(optSetCode, ""), true);
                // A code missing from the XML, including the "???" placeholder, still gets an
                // OptSet with an empty name, so every view has a group.
                if (os == null) os = new OptSet(optSetCode, "");
                // The new OptSet is also added to the dialog's option set list already selected.
                os.IsSelected = true;
                v.OptionSets.Add(os);
                sost = new SolvedOptionSet();
                // The solved set holds its own OptSet built from code and name, not the instance
                // added to OptionSets.
                sost.OptionSet = new OptSet(os.Code, os.Name);
                v.SolvedOptionSets.Add(sost);
            }

            return sost;
        }

        /// <summary>
        /// Places every checked view of the filtered solved option sets left to right along X,
        /// keeping Y and Z of the picked point.
        /// </summary>
        private static void PlaceCheckedViewsOnSheet(Document doc, InsertSheetView v, ref XYZ pnt)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(PlaceCheckedViewsOnSheet)}");
            
            var viewModels = new List<ViewModel>();
            foreach (var sost in v.SolvedOptionSetsFiltered)
                foreach (var vg in sost.ViewGroups)
                    foreach (var vm in vg.Views)
                        viewModels.Add(vm);
            // Reads IsChecked.Value, so every view model reached here must carry a checked state.
            var checkedViewModels = viewModels.Where(vm => vm.IsChecked.Value).ToList();
            foreach (var vm in checkedViewModels)
            {
                if (pnt == null) continue;
                // Schedules are placed with their insertion point at pnt, then pnt moves by 1.25
                // times the instance width; for pnt.X 1.0 and width 0.4, the next view starts at X
                // 1.5.
                if (vm.View.ViewType == ViewType.Schedule)
                {
                    var ss = ScheduleSheetInstance.Create(doc, doc.ActiveView.Id, vm.View.Id, pnt);
                    var boundingBox = ss.get_BoundingBox(doc.ActiveView);
                    pnt = new XYZ(pnt.X + Math.Abs(boundingBox.Max.X - boundingBox.Min.X) * 1.25, pnt.Y, pnt.Z);
                }
                else
                {
                    // Viewports are placed by centre, so pnt first moves half the view outline
                    // width; for pnt.X 1.0 and outline width 0.5, the centre is at 1.25.
                    pnt = new XYZ(pnt.X + Math.Abs(vm.View.Outline.Max.U - vm.View.Outline.Min.U) / 2, pnt.Y, pnt.Z);
                    var vp = Viewport.Create(doc, doc.ActiveView.Id, vm.View.Id, pnt);
                    vp.ChangeTypeId(v.SelViewportType.Id);
                    var boundingBox = vp.get_BoundingBox(doc.ActiveView);
                    // Then it moves 0.75 of the placed viewport's width; with width 0.6 the next
                    // start is 1.25 plus 0.45, which is 1.7.
                    pnt = new XYZ(pnt.X + Math.Abs(boundingBox.Max.X - boundingBox.Min.X) * 0.75, pnt.Y, pnt.Z);
                }
            }
        }

        #endregion
        #region Sheets

        /// <summary>
        /// Maps sheet numbers to sheets case-insensitively; when two numbers differ only by case,
        /// the first sheet collected keeps the entry.
        /// </summary>
        public static Dictionary<string, ViewSheet> GetExistingSheetsByNumber(Document doc)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(GetExistingSheetsByNumber)}");

            var dict = new Dictionary<string, ViewSheet>(StringComparer.OrdinalIgnoreCase);
            var sheetCollector = new FilteredElementCollector(doc);
            sheetCollector.OfClass(typeof(ViewSheet));
            foreach (ViewSheet sheet in sheetCollector)
                if (!dict.ContainsKey(sheet.SheetNumber))
                    dict[sheet.SheetNumber] = sheet;
            return dict;
        }

        /// <summary>
        /// Always appends a numeric suffix, even when initialNumber itself is free: with "A101_1"
        /// taken, "A101" yields "A101_2".
        /// </summary>
        public static string GetUniqueSheetNumber(Dictionary<string, ViewSheet> existingSheets,
            HashSet<string> reservedCodes, string initialNumber)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(GetUniqueSheetNumber)}");

            var count = 1;
            var newSheetNumber = $"{initialNumber}_{count}";
            // Case handling follows the comparers of the collections passed in, not anything set
            // here.
            while (existingSheets.ContainsKey(newSheetNumber) || reservedCodes.Contains(newSheetNumber))
            {
                count += 1;
                newSheetNumber = $"{initialNumber}_{count}";
            }

            return newSheetNumber;
        }

        /// <summary>
        /// Deletes the sheet after confirmation and removes its model from the panel's subsort
        /// group.
        /// </summary>
        public static void DeleteSheet(Document doc, ViewSheetModel vsm)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(DeleteSheet)}");

            if (MessageBox.Show($"Delete sheet '{vsm.ViewSheetTitle}' ?", "GarbeRen", MessageBoxButton.YesNo,
                    MessageBoxImage.Question) == MessageBoxResult.Yes)
            using (var transaction = new Transaction(doc, "Delete Sheet"))
            {
                transaction.Start();
                try
                {
                    doc.Delete(vsm.ViewSheet.Id);
                    transaction.Commit();
                    // The model is removed only after a successful commit, so a failed delete
                    // leaves the panel list unchanged.
                    vsm.SheetSubsortGroup.Sheets.Remove(vsm);
                }
                catch (Exception ex)
                {
                    transaction.RollBack();
                    MessageBox.Show(
                        "Unable to delete sheet. Please ensure sheet is closed.",
                        @"GarbeRen",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning);
                    Logger.LogWarning(ex);
                }
            }
        }

        #endregion
        #region Refresh List of Sheets

        /// <summary>
        /// Rebuilds the panel: option sets from the XML, and every sheet as a ViewSheetModel with
        /// its master-set views, grouped by Sheet Sort and then Sheet Subsort.
        /// </summary>
        public static void RefreshSheets(Document doc, QuickSheetsPanel vQuickSheets)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(RefreshSheets)}");

            // Set xml GarbeRen file path, load OptSets from file:
            vQuickSheets.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            // A missing path, a missing file or a load error each leave an empty option set list
            // rather than stopping the refresh.
            if (string.IsNullOrWhiteSpace(vQuickSheets.lspecFile))
            {
                Logger.LogWarning("GarbeRen XML file path is not configured");
                vQuickSheets.OptSets = new ObservableCollection<OptSet>();
            }
            else if (!File.Exists(vQuickSheets.lspecFile))
            {
                Logger.LogWarning($"GarbeRen XML file does not exist: {vQuickSheets.lspecFile}");
                vQuickSheets.OptSets = new ObservableCollection<OptSet>();
            }
            else
                try
                {
                    vQuickSheets.OptSets =
                        new ObservableCollection<OptSet>(GarbeRenXml.GetOptSets(vQuickSheets.lspecFile).ToList());
                }
                catch (Exception)
                {
                    Logger.LogWarning($"Error loading GarbeRen XML file: {vQuickSheets.lspecFile}");
                    vQuickSheets.OptSets = new ObservableCollection<OptSet>();
                }

            // Models are created first and filled in a second pass, so each sheet's views are read
            // with the model already in the list.
            var viewSheetModelList = new List<ViewSheetModel>();
            var sheetCollector = new FilteredElementCollector(doc);
            sheetCollector.OfClass(typeof(ViewSheet));
            foreach (ViewSheet sheet in sheetCollector)
            {
                var viewSheetModel = new ViewSheetModel(sheet);
                viewSheetModelList.Add(viewSheetModel);
            }

            foreach (var sheetModel in viewSheetModelList)
            {
                var allPlacedViews = sheetModel.ViewSheet.GetAllPlacedViews();
                foreach (var placedViewId in allPlacedViews)
                {
                    var element = doc.GetElement(placedViewId);
                    var elemDao = ElementDaoFactory.Create(element);
                    var message = elemDao.GetEntity(SchemaProvider.MasterSetViewSchema());
                    var entity = elemDao.GetEntity(SchemaProvider.MasterSetDataSchema());
                    if (!message.IsValid())
                        message = elemDao.GetEntity(SchemaProvider.MasterSetViewSchema_Old());
                    // Views without a valid master-set view entity are skipped inside the helper,
                    // so a sheet's Views holds only master-set views.
                    SetViewModelOptionProperties(element, sheetModel, message, entity);
                }

                // Sort properties are set before grouping below, which relies on their "???"
                // fallback to avoid null keys.
                SetSheetSortProperties(sheetModel);
                sheetModel.Number = sheetModel.ViewSheet.SheetNumber;
                sheetModel.Name = sheetModel.ViewSheet.Name;
                // Views are shown ordered by option-set code, then by source view name.
                sheetModel.Views = new ObservableCollection<ViewModel>(
                    sheetModel.Views.OrderBy(vmTmp => vmTmp.OptSetCode).ThenBy(vmTmp => vmTmp.SourceViewName)
                        .ToList());
            }

            // Sheets are ordered by title before grouping, and the grouping keeps that order
            // inside each subsort.
            var enumerable = viewSheetModelList.OrderBy(s => s.ViewSheetTitle);
            vQuickSheets.MasterSetSheets = new ObservableCollection<ViewSheetModel>(enumerable.ToList());
            vQuickSheets.SheetGroups = new ObservableCollection<SheetSortGroup>();
            // Two-level grouping: outer groups by SheetSort, inner groups by SheetSubsort, each
            // ordered by key with the default string comparer.
            foreach (var grp1 in from svm in vQuickSheets.MasterSetSheets
                         group svm by svm.SheetSort
                into a
                         select new
                         {
                             GroupName = a.Key,
                             SheetSortViews = a
                         }
                     into b
                     orderby b.GroupName
                     select b)
            {
                var sortGroup = new SheetSortGroup(grp1.GroupName);
                foreach (var grp2 in from svm in grp1.SheetSortViews
                             group svm by svm.SheetSubsort
                    into a
                             select new
                             {
                                 GroupName = a.Key,
                                 SheetSubsortViews = a
                             }
                         into b
                         orderby b.GroupName
                         select b)
                {
                    var subsortGroup = new SheetSubsortGroup(grp2.GroupName);
                    foreach (var svm in grp2.SheetSubsortViews)
                    {
                        subsortGroup.Sheets.Add(svm);
                        // The back-reference lets DeleteSheet and InsertClonedSheetModel reach the
                        // group without searching the tree.
                        svm.SheetSubsortGroup = subsortGroup;
                    }

                    sortGroup.SheetSubsorts.Add(subsortGroup);
                }

                vQuickSheets.SheetGroups.Add(sortGroup);
            }
        }

        /// <summary>
        /// Reads the sheet's "Sheet Sort" and "Sheet Subsort" parameters by exact, case-sensitive
        /// name; if several parameters share a name, the last one in order wins.
        /// </summary>
        public static void SetSheetSortProperties(ViewSheetModel vsm)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(SetSheetSortProperties)}");

            foreach (var para in vsm.ViewSheet.GetOrderedParameters())
                if (string.Compare(para.Definition.Name, "Sheet Sort") == 0)
                    vsm.SheetSort = para.AsString();
                else if (string.Compare(para.Definition.Name, "Sheet Subsort") == 0)
                    vsm.SheetSubsort = para.AsString();

            // Missing or empty values become "???", matching the placeholder used for view option
            // fields.
            if (string.IsNullOrEmpty(vsm.SheetSort)) vsm.SheetSort = "???";
            if (string.IsNullOrEmpty(vsm.SheetSubsort)) vsm.SheetSubsort = "???";
        }

        /// <summary>
        /// Adds a view model for a placed view, but only when ent, the view-schema entity, is
        /// valid; its option fields are read from ent2, the data-schema entity.
        /// </summary>
        private static void SetViewModelOptionProperties(Element elem, ViewSheetModel vsm, IEntityDao ent,
            IEntityDao ent2)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(SetViewModelOptionProperties)}");
            
            if (!ent.IsValid()) return;

            // NewSourceView and NewOptSet start null, so the model begins with no pending
            // replacement.
            var viewModel = new ViewModel((View)elem)
            {
                ParentSheet = vsm.ViewSheet,
                NewSourceView = null,
                NewOptSet = null
            };
            try
            {
                viewModel.OptSetCode = InputValidationHelper.GetFieldValue<string>(ent2, "OptionSetCode");
                viewModel.SourceViewName = InputValidationHelper.GetFieldValue<string>(ent2, "SourceViewName");
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            if (string.IsNullOrEmpty(viewModel.OptSetCode)) viewModel.OptSetCode = "???";
            if (string.IsNullOrEmpty(viewModel.SourceViewName)) viewModel.SourceViewName = "???";
            vsm.Views.Add(viewModel);
        }
        #endregion
        #region Clone Sheets

        /// <summary>
        /// Clones a sheet through the CloneSheet dialog: a new sheet with the edited name, number
        /// and sort values, the original viewports or their replacements, new schedules and the
        /// remaining sheet elements.
        /// </summary>
        public static void CloneSheet(Document doc, ViewSheetModel vsm, UIApplication app,
            QuickSheetsPanel vQuickSheets)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(CloneSheet)}");

            try
            {
                var optSets = vQuickSheets.OptSets;
                var cloneSheet = new CloneSheet(doc, vsm, optSets);
                if (cloneSheet.ShowDialog() == true)
                {
                    ViewSheet newSheet = null;
                    using (var transaction = new Transaction(doc, "Create a new ViewSheet"))
                    {
                        transaction.Start();
                        try
                        {
                            // InvalidElementId creates the sheet without a title block; title
                            // blocks and other annotations come only from the later element copy.
                            newSheet = ViewSheet.Create(doc, ElementId.InvalidElementId);
                            newSheet.Name = cloneSheet.Sheet.Name;
                            newSheet.SheetNumber = cloneSheet.Sheet.Number;
                            SetSheetStringParameter(newSheet, "Sheet Sort", cloneSheet.Sheet.SheetSort);
                            SetSheetStringParameter(newSheet, "Sheet Subsort", cloneSheet.Sheet.SheetSubsort);
                            // Failures while copying content are logged but the transaction still
                            // commits, so the new sheet keeps its name, number and whatever was
                            // placed before the failure.
                            try
                            {
                                // Copy original sheet viewports to sheet (before replacement):
                                CopyViewportsToSheet(doc, vsm, newSheet, cloneSheet.Sheet.Views);
                                // Place new schedules:
                                PlaceNewSchedulesOnSheet(doc, vsm, newSheet, cloneSheet.Sheet.Views);
                                // The non-viewport copy sits in its own try, so its failure does
                                // not skip the commit of viewports and schedules already placed.
                                try
                                {
                                    // Copy views and other non-viewports:
                                    CopyNonViewportsAndSchedules(doc, vsm, newSheet);
                                }
                                catch (Exception exc)
                                {
                                    Logger.LogWarning(exc);
                                }
                            }
                            catch (Exception exv)
                            {
                                Logger.LogWarning(exv);
                            }

                            transaction.Commit();
                        }
                        catch (Exception exn)
                        {
                            transaction.RollBack();
                            MessageBox.Show(
                                "Unable to clone sheet.",
                                @"GarbeRen",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning);
                            Logger.LogWarning(exn);
                        }
                    }

                    try
                    {
                        // Activation runs after the transaction is closed; a failure here only
                        // logs, because the sheet already exists.
                        if (newSheet != null)
                            app.ActiveUIDocument.ActiveView = newSheet;
                    }
                    catch (Exception ex2)
                    {
                        Logger.LogWarning($"Sheet created successfully but unable to activate: {ex2.Message}");
                    }


                    // If sort and subsort match the original case-insensitively, the clone is
                    // added to the original's subsort group in place; otherwise the whole panel is
                    // rebuilt, since it may need a new group.
                    if (string.Compare(cloneSheet.Sheet.SheetSort.ToLower(),
                            cloneSheet.OriginalSheet.SheetSort.ToLower()) == 0 &&
                        string.Compare(cloneSheet.Sheet.SheetSubsort.ToLower(),
                            cloneSheet.OriginalSheet.SheetSubsort.ToLower()) == 0)
                        InsertClonedSheetModel(doc, newSheet, cloneSheet);
                    else
                        RefreshSheets(doc, vQuickSheets);
                }
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("cloning sheet");
                Logger.LogError(nameof(CloneSheet), ex);
            }
        }

        /// <summary>
        /// Sets the first parameter found under that name; a sheet without such a parameter is left
        /// unchanged without an error.
        /// </summary>
        private static void SetSheetStringParameter(ViewSheet sheet, string parameterName, string value)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(SetSheetStringParameter)}");

            var parameter = sheet.GetParameters(parameterName);
            if (parameter is not null && parameter.Count > 0)
            {
                var parameter2 = parameter[0];
                parameter2.Set(value);
            }
        }

        /// <summary>
        /// Builds the panel model for a cloned sheet from the dialog's values and inserts it into
        /// the original sheet's subsort group.
        /// </summary>
        private static void InsertClonedSheetModel(Document doc, ViewSheet newSheet, CloneSheet cloneSheetDialog)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(InsertClonedSheetModel)}");

            var originalSheet = cloneSheetDialog.OriginalSheet;
            var sheet = new ViewSheetModel(newSheet);
            sheet.SheetSort = cloneSheetDialog.Sheet.SheetSort;
            sheet.SheetSubsort = cloneSheetDialog.Sheet.SheetSubsort;
            sheet.Number = cloneSheetDialog.Sheet.Number;
            sheet.Name = cloneSheetDialog.Sheet.Name;
            InsertSheetViewsAndUpdateModel(doc, newSheet, sheet, originalSheet.SheetSubsortGroup);
        }

        /// <summary>
        /// Rebuilds a sheet model's views from the sheet, optionally attaches it to a subsort
        /// group, and re-sorts that group by number then name.
        /// </summary>
        private static void InsertSheetViewsAndUpdateModel(Document doc, ViewSheet sheet, ViewSheetModel vsm,
            SheetSubsortGroup subsortGroup = null)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(InsertSheetViewsAndUpdateModel)}");

            if (string.IsNullOrEmpty(vsm.SheetSort)) vsm.SheetSort = "???";
            if (string.IsNullOrEmpty(vsm.SheetSubsort)) vsm.SheetSubsort = "???";

            // Populate new sheet's views:
            vsm.Views = new ObservableCollection<ViewModel>();
            // Views is replaced before this loop, so repeated calls do not accumulate duplicate
            // entries.
            var allPlacedViews = sheet.GetAllPlacedViews();
            foreach (var placedViewId in allPlacedViews)
            {
                var view = doc.GetElement(placedViewId);
                var elemDao = ElementDaoFactory.Create(view);
                var message = elemDao.GetEntity(SchemaProvider.MasterSetViewSchema());
                var entity = elemDao.GetEntity(SchemaProvider.MasterSetDataSchema());
                if (!message.IsValid())
                    message = elemDao.GetEntity(SchemaProvider.MasterSetViewSchema_Old());
                SetViewModelOptionProperties(view, vsm, message, entity);
            }

            // Insert new ViewSheetModel (sheet):
            if (subsortGroup != null)
            {
                // When no group is passed, as in EditSheet, vsm must already hold a
                // SheetSubsortGroup for the sort below.
                vsm.SheetSubsortGroup = subsortGroup;
                vsm.SheetSubsortGroup.Sheets.Add(vsm);
            }

            // The group's Sheets is replaced by a new sorted collection rather than reordered in
            // place.
            vsm.SheetSubsortGroup.Sheets = new ObservableCollection<ViewSheetModel>(
                vsm.SheetSubsortGroup.Sheets.OrderBy(vsmTmp => vsmTmp.Number).ThenBy(vsmTmp => vsmTmp.Name).ToList());
        }

        /// <summary>
        /// Copies every non-type element owned by the source sheet except viewports and schedule
        /// instances, which the other clone steps handle.
        /// </summary>
        private static void CopyNonViewportsAndSchedules(Document doc, ViewSheetModel sourceSheet,
            ViewSheet targetSheet)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(CopyNonViewportsAndSchedules)}");

            ICollection<ElementId> elems = new List<ElementId>();
            var elementCollector = new FilteredElementCollector(doc, sourceSheet.ViewSheet.Id);
            elementCollector.WhereElementIsNotElementType();
            foreach (var elem in elementCollector.ToElements())
            {
                if (elem is Viewport || elem is ScheduleSheetInstance) continue;

                elems.Add(elem.Id);
            }

            // The copy uses no transform and default options, so copied elements keep their sheet
            // positions.
            if (elems.Count > 0) ElementTransformUtils.CopyElements(sourceSheet.ViewSheet, elems, targetSheet, null, null);
        }

        /// <summary>
        /// For each schedule instance on the source sheet whose view model is unchecked and has a
        /// NewView, places that new schedule at the same point on the target sheet.
        /// </summary>
        private static void PlaceNewSchedulesOnSheet(Document doc, ViewSheetModel sourceSheet, ViewSheet targetSheet,
            ObservableCollection<ViewModel> sheetViews, bool replace = false)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(PlaceNewSchedulesOnSheet)}");

            var elementCollector = new FilteredElementCollector(doc, sourceSheet.ViewSheet.Id);
            elementCollector.OfClass(typeof(ScheduleSheetInstance));
            ScheduleSheetInstance sourceSsi = null;
            foreach (var elem in elementCollector.ToElements())
            {
                sourceSsi = (ScheduleSheetInstance)elem;
                // "== !true" matches only IsChecked equal to false; checked and null states are
                // both excluded.
                var ssViewModels = sheetViews.Where(vmTmp => vmTmp.View.Id == sourceSsi.ScheduleId && vmTmp.IsChecked == !true);
                if (ssViewModels.Count() > 0)
                {
                    var ssViewModel = ssViewModels.ElementAtOrDefault(0);
                    // An unchecked schedule with no NewView is skipped and nothing replaces it.
                    if (ssViewModel.NewView == null) continue;
                    ScheduleSheetInstance.Create(doc, targetSheet.Id, ssViewModel.NewView.Id, sourceSsi.Point);
                    // Only the edit path passes replace as true, removing the original instance
                    // after its replacement is placed on the same sheet.
                    if (replace) doc.Delete(sourceSsi.Id);
                }
            }
        }

        /// <summary>
        /// Places on the target sheet the legends and the unchecked non-legend views' replacements,
        /// reusing each source viewport's centre and type.
        /// </summary>
        private static void CopyViewportsToSheet(Document doc, ViewSheetModel sourceSheet, ViewSheet targetSheet, ObservableCollection<ViewModel> sheetViews)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(CopyViewportsToSheet)}");

            var elementCollector = new FilteredElementCollector(doc, sourceSheet.ViewSheet.Id);
            elementCollector.OfClass(typeof(Viewport));
            Viewport sourceVp = null;
            foreach (var elem in elementCollector)
            {
                sourceVp = (Viewport)elem;
                var v = (View)doc.GetElement(sourceVp.ViewId);
                // Legends have no option values, therefore it's best to just copy the viewport...
                if (v.ViewType == ViewType.Legend)
                {
                    try
                    {
                        // The legend view itself is placed again, not copied, at the same centre
                        // and with the same viewport type; a failure affects only that legend.
                        var vp = Viewport.Create(doc, targetSheet.Id, v.Id, sourceVp.GetBoxCenter());
                        vp.ChangeTypeId(sourceVp.GetTypeId());
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                }
                else
                {
                    // IsChecked == false for viewports means that we want to place a new view of the same view type on the sheet:
                    var viewModels = sheetViews.Where(vmTmp => vmTmp.View.Id == sourceVp.ViewId && vmTmp.IsChecked == false);
                    if (viewModels.Count() > 0)
                    {
                        var viewModel = viewModels.ElementAtOrDefault(0);
                        // Crop-box logic to ensure new view's crop size and orientation matches the original view (if crop box activated):
                        if (string.Compare(viewModel.View.ViewDirection.ToString(),
                                viewModel.NewView.ViewDirection.ToString()) == 0)
                            viewModel.NewView.CropBox = viewModel.View.CropBox;
                        // Active and visible crop flags are copied even when the directions differ
                        // and the crop box itself was kept.
                        viewModel.NewView.CropBoxActive = viewModel.View.CropBoxActive;
                        viewModel.NewView.CropBoxVisible = viewModel.View.CropBoxVisible;

                        // Ensure view scales match exactly:
                        viewModel.NewView.get_Parameter((BuiltInParameter)(-1005094))
                            .Set(viewModel.View.get_Parameter((BuiltInParameter)(-1005094)).AsInteger());

                        // Created after the crop and scale changes, so the viewport's size
                        // reflects the adjusted view.
                        var vp = Viewport.Create(doc, targetSheet.Id, viewModel.NewView.Id, sourceVp.GetBoxCenter());
                        vp.ChangeTypeId(sourceVp.GetTypeId());
                    }
                }
            }
        }

        #endregion
        #region Edit Sheets

        /// <summary>
        /// Edits a sheet in place through the CloneSheet dialog in edit mode, then updates the
        /// panel model locally or refreshes the whole panel.
        /// </summary>
        public static void EditSheet(Document doc, ViewSheetModel vsm, QuickSheetsPanel vQuickSheets)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(EditSheet)}");

            try
            {
                var optSets = vQuickSheets.OptSets;
                var editSheet = new CloneSheet(doc, vsm, optSets);
                editSheet.IsEditMode = true;
                editSheet.Title = "Edit Sheet";
                if (editSheet.ShowDialog() == true)
                    using (var transaction = new Transaction(doc, "Edit Sheet"))
                    {
                        transaction.Start();
                        try
                        {
                            vsm.ViewSheet.Name = editSheet.Sheet.Name;
                            vsm.ViewSheet.SheetNumber = editSheet.Sheet.Number;
                            SetSheetStringParameter(vsm.ViewSheet, "Sheet Sort", editSheet.Sheet.SheetSort);
                            SetSheetStringParameter(vsm.ViewSheet, "Sheet Subsort", editSheet.Sheet.SheetSubsort);
                            // Remove/replace original sheet viewports, if viewmodel.isChecked == false:
                            try
                            {
                                // A failure while replacing viewports or schedules is shown and
                                // logged, yet the name, number and sort changes are still
                                // committed below.
                                ReplaceSheetViewports(doc, vsm.ViewSheet, editSheet.Sheet.Views);
                                PlaceNewSchedulesOnSheet(doc, vsm, vsm.ViewSheet, editSheet.Sheet.Views, true);
                            }
                            catch (Exception exn)
                            {
                                MessageBox.Show(
                                    "An error occurred while editing sheet. The error has been logged for further investigation.");
                                Logger.LogWarning(exn);
                            }

                            // The panel is updated only after the commit, so it reflects what the
                            // document now holds.
                            transaction.Commit();
                            // Update list of sheets directly if sheet sort or subsort have NOT been changed:
                            if (string.Compare(editSheet.Sheet.SheetSort.ToLower(),
                                    editSheet.OriginalSheet.SheetSort.ToLower()) == 0 &&
                                string.Compare(editSheet.Sheet.SheetSubsort.ToLower(),
                                    editSheet.OriginalSheet.SheetSubsort.ToLower()) == 0)
                            {
                                vsm.Number = editSheet.Sheet.Number;
                                vsm.Name = editSheet.Sheet.Name;
                                // The title is rebuilt as number and name joined by " - ", for
                                // example "A101 - Ground Floor".
                                vsm.ViewSheetTitle = vsm.Number + " - " + vsm.Name;
                                InsertSheetViewsAndUpdateModel(doc, vsm.ViewSheet, vsm);
                            }
                            // Otherwise, refresh the list of sheets:
                            else
                            {
                                RefreshSheets(doc, vQuickSheets);
                            }
                        }
                        catch (Exception ex)
                        {
                            transaction.RollBack();
                            MessageBox.Show(
                                "Unable to edit sheet.",
                                @"GarbeRen",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning);
                            Logger.LogWarning(ex);
                            // After a rollback the panel is rebuilt from the document, discarding
                            // any partly updated model state.
                            RefreshSheets(doc, vQuickSheets);
                        }
                    }
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing sheet");
                Logger.LogError(nameof(EditSheet), ex);
            }
        }

        /// <summary>
        /// Replaces viewports on a sheet according to the view models: a matching viewport is
        /// deleted when its model has a NewView or is checked, and a NewView is placed where it
        /// stood.
        /// </summary>
        private static void ReplaceSheetViewports(Document doc, ViewSheet sheet,
            ObservableCollection<ViewModel> viewModels)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(ReplaceSheetViewports)}");

            var elementCollector = new FilteredElementCollector(doc, sheet.Id);
            elementCollector.OfClass(typeof(Viewport));
            Viewport sheetVp = null;
            foreach (var elem in elementCollector.ToElements())
            {
                sheetVp = (Viewport)elem;
                var sheetView = (View)doc.GetElement(sheetVp.ViewId);
                // Legends are never touched by an edit.
                if (sheetView.ViewType == ViewType.Legend) continue;

                var vmList = viewModels.Where(vmTmp => vmTmp.View.Id == sheetVp.ViewId).ToList();
                if (vmList.Count > 0)
                {
                    var vm = vmList[0];
                    // Centre and type are read before the delete, because the viewport cannot be
                    // read once it is removed.
                    var center = sheetVp.GetBoxCenter();
                    var vpTypeId = sheetVp.GetTypeId();
                    // Remove sheet viewport if a new view is set or the view is checked:
                    if (vm.NewView != null || vm.IsChecked == true) doc.Delete(sheetVp.Id);

                    // Place new viewport with new view ONLY if new view is different:
                    if (vm.NewView != null)
                    {
                        // Crop-box logic to ensure new view's crop size and orientation matches the original view:
                        vm.NewView.CropBox = vm.View.CropBox;
                        vm.NewView.CropBoxActive = vm.View.CropBoxActive;
                        vm.NewView.CropBoxVisible = vm.View.CropBoxVisible;
                        // A checked model without a NewView gets no replacement, so its viewport
                        // is removed from the sheet.
                        var vp = Viewport.Create(doc, sheet.Id, vm.NewView.Id, center);
                        vp.ChangeTypeId(vpTypeId);
                    }
                }
            }
        }
        #endregion
        #endregion
    }
}
