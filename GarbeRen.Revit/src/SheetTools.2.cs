/*
 * Revit sheet tools for a master set workflow. They purge master set plan views that sit on no
 * sheet, place master set views on the active sheet through an InsertSheetView dialog, and build,
 * clone, edit and delete the sheets listed in a QuickSheetsPanel. A view counts as a master set
 * view when its extensible storage holds a valid MasterSetViewSchema entity or, failing that, one
 * of the old schema. Its option set code and source view name come from MasterSetDataSchema.
 * RefreshSheets rebuilds the panel's whole sheet tree from the Sheet Sort and Sheet Subsort
 * parameters, and CloneSheet and EditSheet either patch that tree in place or call RefreshSheets.
 * Model changes run inside a Transaction opened by a public entry point, and the private helpers
 * run inside that transaction.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Logging;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Xml.Linq;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Holds no state: every member except the empty constructor is static and works only on the
    /// Document, dialogs and panel models passed in.
    /// </summary>
    public class SheetTools
    {
        public SheetTools()
        {

        }
        /// <summary>
        /// Finds non-template plan views that carry a master set view entity but have no
        /// VIEW_REFERENCING_SHEET value, then asks for confirmation and deletes them all in one
        /// transaction.
        /// </summary>
        public static void PurgeMasterSetViews(Document doc)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(PurgeMasterSetViews)}");

            // Ids are gathered first and deleted in one call after the loop, so the collector is
            // not walked while elements are being removed.
            List<ElementId> ids = new List<ElementId>();

            FilteredElementCollector col = new FilteredElementCollector(doc);
            col.OfClass(typeof(ViewPlan));

            foreach (ViewPlan opv in col)
            {
                if (opv.IsTemplate)
                    continue;

                Parameter param = opv.get_Parameter(BuiltInParameter.VIEW_REFERENCING_SHEET);
                IElementDao dao = ElementDaoFactory.Create(opv);
                // The current schema is tried first and the old one only when the current entity
                // is invalid, so views tagged under either schema are purged.
                IEntityDao entMasterSetViewSchema = dao.GetEntity(SchemaProvider.MasterSetViewSchema());
                if (!entMasterSetViewSchema.IsValid())
                    entMasterSetViewSchema = dao.GetEntity(SchemaProvider.MasterSetViewSchema_Old());

                // An empty VIEW_REFERENCING_SHEET value means the view is not placed on any sheet,
                // which is what makes it purgeable.
                if (!param.HasValue &&
                    entMasterSetViewSchema.IsValid())
                {
                    ids.Add(opv.Id);
                }

            }
            // With zero candidates the user gets an information box and no transaction is opened.
            if (ids.Count < 1)
            {
                MessageBox.Show("No Master Set views to purge.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }

            if (MessageBox.Show("Purge (" + ids.Count + ") Master Set views?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                try
                {
                    // If Delete throws, Commit is skipped and disposing the Revit transaction
                    // rolls it back, so either all views are deleted or none are.
                    using (Transaction T = new Transaction(doc, "Purge unused views"))
                    {
                        T.Start();
                        doc.Delete(ids);
                        T.Commit();
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show("An error occurred while purging master set views. The error has been logged for further investigation.");
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>
        /// Builds the InsertSheetView dialog from every master set view in the document, sorts its
        /// trees, and shows it. After the user picks a point, it places the checked views on the
        /// active sheet in one transaction. It returns early if the active view is not a sheet or
        /// the GarbeRen XML path is blank or missing.
        /// </summary>
        public static void InsertViewsToActiveSheet(Document doc, UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(InsertViewsToActiveSheet)}");

            if (doc.ActiveView.ViewType != ViewType.DrawingSheet)
            {
                MessageBox.Show("Must be active in a sheet.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            Views.InsertSheetView v = new Views.InsertSheetView();
            // The XML file supplies option set names for GetOrCreateSolvedOptionSet, so it must
            // exist before any view model is built.
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            if (string.IsNullOrWhiteSpace(lspecFile))
            {
                MessageBox.Show("GarbeRen XML file path is not configured.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                Logger.LogWarning("GetGarbeRenXML returned null or empty path");
                return;
            }

            if (!System.IO.File.Exists(lspecFile))
            {
                MessageBox.Show($"GarbeRen XML file not found:{Environment.NewLine}{lspecFile}", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                Logger.LogWarning($"GarbeRen XML file does not exist: {lspecFile}");
                return;
            }

            XDocument xdoc = GarbeRenXml.GetXdoc(lspecFile);
            ObservableCollection<View> validInsertViews = CollectValidInsertViews(doc);

            // Each view is added on its own inside a try, so one view with bad data is logged and
            // skipped without stopping the rest.
            foreach (View iv in validInsertViews)
            {
                try
                {
                    InsertViewToActiveSheet(v, xdoc, iv);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }

            // These collections are rebuilt from sorted sequences: option sets by code, source
            // view groups by name, and solved option sets by their option set code.
            v.OptionSets = new ObservableCollection<GarbeRen.Common.Models.OptSet>(v.OptionSets.OrderBy(ostTmp => ostTmp.Code));
            v.SourceViewGroups = new ObservableCollection<ViewGroup>(v.SourceViewGroups.OrderBy(vgTmp => vgTmp.Name));
            v.SolvedOptionSets = new ObservableCollection<SolvedOptionSet>(v.SolvedOptionSets.OrderBy(sostTmp => sostTmp.OptionSet.Code));

            // Inside each solved option set, view groups are sorted by name and the views in each
            // group by view name, so the dialog tree is ordered at every level.
            foreach (SolvedOptionSet sost in v.SolvedOptionSets)
            {
                sost.ViewGroups = new ObservableCollection<ViewGroup>(sost.ViewGroups.OrderBy(vgTmp => vgTmp.Name));

                foreach (ViewGroup vg in sost.ViewGroups)
                {
                    vg.Views = new ObservableCollection<ViewModel>(vg.Views.OrderBy(vmTmp => vmTmp.View.Name));
                }
            }

            // Run after all sorting, because PlaceCheckedViewsOnSheet later reads
            // SolvedOptionSetsFiltered and not SolvedOptionSets.
            v.UpdateFilteredViews();
            // Viewport types are filled here and then re-sorted by name on the next line.
            PopulateViewportTypes(doc, v);

            v.ViewportTypes = new ObservableCollection<ElementType>(v.ViewportTypes.OrderBy(et => et.Name));

            if (v.ShowDialog() == true)
            {
                XYZ pnt = null;

                try
                {
                    // A null point means the user cancelled, and the method returns before any
                    // transaction starts.
                    pnt = UserInput.PickPoint(uidoc, "Left click to place view(s).");

                    if (pnt is null)
                    {
                        Logger.LogDebug("User cancelled point selection.");
                        return;
                    }

                    using (Transaction transaction = new Transaction(doc, "Insert Sheet Views"))
                    {
                        transaction.Start();
                        // pnt is passed by ref, and PlaceCheckedViewsOnSheet moves it right after
                        // each view it places.
                        PlaceCheckedViewsOnSheet(doc, v, ref pnt);
                        transaction.Commit();
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show("An error occurred while inserting view. The error has been logged for further investigation.");
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>
        /// Collects plan, schedule and section views, excluding templates, that carry a valid
        /// master set view entity under the current or the old schema. These are the candidates the
        /// insert dialog offers.
        /// </summary>
        private static ObservableCollection<View> CollectValidInsertViews(Document doc)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(CollectValidInsertViews)}");

            List<ElementFilter> vts = new List<ElementFilter>();
            vts.Add(new ElementClassFilter(typeof(ViewPlan)));
            vts.Add(new ElementClassFilter(typeof(ViewSchedule)));
            vts.Add(new ElementClassFilter(typeof(ViewSection)));

            FilteredElementCollector viewCol = new FilteredElementCollector(doc);
            // The LogicalOrFilter over the three class filters returns an element if it matches
            // any one of the classes.
            viewCol.WherePasses(new LogicalOrFilter(vts));

            ObservableCollection<View> validInsertViews = new ObservableCollection<View>();

            foreach (View iv in viewCol)
            {
                if (iv.IsTemplate)
                    continue;

                IElementDao dao = ElementDaoFactory.Create(iv);
                IEntityDao masterSetViewEnt = dao.GetEntity(SchemaProvider.MasterSetViewSchema());

                if (!masterSetViewEnt.IsValid())
                    masterSetViewEnt = dao.GetEntity(SchemaProvider.MasterSetViewSchema_Old());

                if (masterSetViewEnt.IsValid())
                {
                    validInsertViews.Add(iv);
                }
            }

            return validInsertViews;
        }

        /// <summary>
        /// Fills the dialog's viewport type list and its selection. If the document already has a
        /// placed viewport, every type valid for it is offered and the document's default viewport
        /// type is preselected. Otherwise only the default type is offered.
        /// </summary>
        private static void PopulateViewportTypes(Document doc, Views.InsertSheetView v)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(PopulateViewportTypes)}");

            var defaultViewportType = (ElementType)doc.GetElement(doc.GetDefaultElementTypeId(ElementTypeGroup.ViewportType));

            FilteredElementCollector viewPortCol = new FilteredElementCollector(doc);
            viewPortCol.OfClass(typeof(Viewport))
                .WhereElementIsNotElementType();

            // An existing viewport instance is needed only to call GetValidTypes. Any viewport
            // works, so the first one is taken.
            if (viewPortCol.Count() > 0)
            {
                Viewport vp = (Viewport)viewPortCol.ElementAtOrDefault(0);
                foreach (ElementId id in vp.GetValidTypes())
                {
                    ElementType et = (ElementType)doc.GetElement(id);
                    v.ViewportTypes.Add(et);

                    if (et.Id == defaultViewportType.Id)
                        v.SelViewportType = et;
                }
                // Returns here so the default type is not added a second time below.
                return;
            }

            v.ViewportTypes.Add(defaultViewportType);
            v.SelViewportType = defaultViewportType;
        }

        /// <summary>
        /// Turns one master set view into a checked ViewModel and files it in two places: under its
        /// solved option set and view group, and under its source view group.
        /// </summary>
        private static void InsertViewToActiveSheet(InsertSheetView v, XDocument xdoc, View iv)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(InsertViewToActiveSheet)}");

            Parameter onSheet = iv.get_Parameter(BuiltInParameter.VIEW_REFERENCING_SHEET);
            Parameter sourceView = iv.get_Parameter(BuiltInParameter.VIEW_REFERENCING_DETAIL);

            ViewModel vm = new ViewModel(iv);
            vm.IsChecked = true;

            // A view already on a sheet stays listed but is disabled. Its tooltip joins the sheet
            // reference and the referencing detail, for example "A101 - 3".
            if (onSheet.HasValue)
            {
                vm.IsEnabled = false;
                vm.ToolTip = onSheet.AsString() + " - " + sourceView.AsString();
            }

            IElementDao dao = ElementDaoFactory.Create(iv);
            IEntityDao ent = dao.GetEntity(SchemaProvider.MasterSetDataSchema());

            // Must run before GetOrCreateSolvedOptionSet, which lower-cases OptSetCode and so
            // needs the non-empty value this call guarantees.
            SetViewModelOptionFields(vm, ent);

            SolvedOptionSet sost = GetOrCreateSolvedOptionSet(v, xdoc, vm.OptSetCode);
            ViewGroup vg = GetOrCreateSolvedOptionSetViewGroupAndAddView(sost, iv, vm);
            EnsureSourceViewGroupWithViewModel(v, iv, vm.SourceViewName);
        }

        /// <summary>
        /// Reads OptionSetCode and SourceViewName from the data schema entity into the view model.
        /// A read error is only logged, and an empty or missing value becomes "???", so views
        /// without data group together under that placeholder.
        /// </summary>
        public static void SetViewModelOptionFields(ViewModel vm, IEntityDao ent)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(SetViewModelOptionFields)}");

            try
            {
                vm.OptSetCode = InputValidationHelper.GetFieldValue<string>(ent, "OptionSetCode");
                vm.SourceViewName = InputValidationHelper.GetFieldValue<string>(ent, "SourceViewName");
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            if (string.IsNullOrEmpty(vm.OptSetCode))
                vm.OptSetCode = "???";

            if (string.IsNullOrEmpty(vm.SourceViewName))
                vm.SourceViewName = "???";
        }

        /// <summary>
        /// Finds the group in the solved option set whose name equals the view's VIEW_GROUP
        /// parameter, creating an expanded one from the view when none matches. It then appends the
        /// view model to that group and returns the group.
        /// </summary>
        private static ViewGroup GetOrCreateSolvedOptionSetViewGroupAndAddView(SolvedOptionSet sost, View iv, ViewModel vm)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(GetOrCreateSolvedOptionSetViewGroupAndAddView)}");

            // The name is compared exactly and case-sensitively, so groups differing only in case
            // become separate groups.
            string viewGroupName = iv.get_Parameter(BuiltInParameter.VIEW_GROUP).AsString();
            IEnumerable<ViewGroup> filtered = sost.ViewGroups.Where(vgTmp => vgTmp.Name == viewGroupName);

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
        /// Makes sure the dialog's source view tree has a group for the view's VIEW_GROUP name
        /// holding one checked entry titled with the source view name. These entries are bare
        /// ViewModels with no View, so they work as filter choices and cannot be placed.
        /// </summary>
        private static void EnsureSourceViewGroupWithViewModel(InsertSheetView v, View iv, string sourceViewName)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(EnsureSourceViewGroupWithViewModel)}");

            string viewGroupName = iv.get_Parameter(BuiltInParameter.VIEW_GROUP).AsString();
            IEnumerable<ViewGroup> filterByGroup = v.SourceViewGroups.Where(vgTmp => vgTmp.Name == viewGroupName);

            if (filterByGroup.Count() > 0)
            {
                ViewGroup vg = filterByGroup.ElementAtOrDefault(0);
                IEnumerable<ViewModel> filterByName = vg.Views.Where(vmTmp => vmTmp.ViewTitle == sourceViewName);
                // An existing group gets a new entry only when no entry already has the same
                // title, so repeated source view names appear once per group.
                if (filterByName.Count() < 1)
                {
                    ViewModel vm = new ViewModel();
                    vm.ViewTitle = sourceViewName;
                    vm.IsChecked = true;
                    vg.Views.Add(vm);
                }
            }
            else
            {
                // A new group starts expanded and checked with its first entry checked, so every
                // source view is selected by default.
                ViewGroup vg = new ViewGroup(iv);
                vg.IsExpanded = true;
                vg.IsChecked = true;

                ViewModel vm = new ViewModel();
                vm.ViewTitle = sourceViewName;
                vm.IsChecked = true;
                vg.Views.Add(vm);

                v.SourceViewGroups.Add(vg);
            }
        }

        /// <summary>
        /// Returns the solved option set whose code equals optSetCode, ignoring case, or creates
        /// one. A new one is registered both in the dialog's OptionSets, marked selected, and in
        /// SolvedOptionSets.
        /// </summary>
        private static SolvedOptionSet GetOrCreateSolvedOptionSet(InsertSheetView v, XDocument xdoc, string optSetCode)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(GetOrCreateSolvedOptionSet)}");

            IEnumerable<SolvedOptionSet> filtered = v.SolvedOptionSets.Where(sostTmp => sostTmp.OptionSet.Code.ToLower() == optSetCode.ToLower());
            SolvedOptionSet sost = null;

            if (filtered.Count() > 0)
            {
                sost = filtered.ElementAtOrDefault(0);
            }
            else
            {
                // When the XML has no option set for the code, a fallback with the code and an
                // empty name is used, so "???" or an unknown code still gets a group.
                OptSet os = GarbeRenXml.GetOptSet(xdoc, new OptSet(optSetCode, string.Empty), true);
                if (os is null)
                    os = new OptSet(optSetCode, string.Empty);
                os.IsSelected = true;
                v.OptionSets.Add(os);

                sost = new SolvedOptionSet();
                // The solved set holds a fresh OptSet built from the code and name, separate from
                // the instance added to OptionSets.
                sost.OptionSet = new OptSet(os.Code, os.Name);
                v.SolvedOptionSets.Add(sost);
            }

            return sost;
        }

        /// <summary>
        /// Places each checked view from the filtered solved option sets onto the active sheet,
        /// left to right along a shared baseline, starting at pnt. Schedules become
        /// ScheduleSheetInstances and other views become Viewports of the chosen type.
        /// </summary>
        private static void PlaceCheckedViewsOnSheet(Document doc, InsertSheetView v, ref XYZ pnt)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(PlaceCheckedViewsOnSheet)}");

            var t = new List<ViewModel>();

            foreach (var sos in v.SolvedOptionSetsFiltered)
                foreach (var vg in sos.ViewGroups)
                    foreach (var vm in vg.Views)
                        t.Add(vm);

            // IsChecked is read through .Value, so every collected view model must have a non-null
            // IsChecked.
            List<ViewModel> checkedViews = t.Where(vm => vm.IsChecked.Value).ToList();

            foreach (var viewModel in checkedViews)
            {
                if (pnt is null)
                    continue;

                if (viewModel.View.ViewType == ViewType.Schedule)
                {
                    // A schedule is placed with the point as given, and the point then moves right
                    // by 1.25 times its sheet bounding box width. For example, a width of 0.4
                    // moves the next point 0.5 to the right.
                    ScheduleSheetInstance ssi = ScheduleSheetInstance.Create(doc, doc.ActiveView.Id, viewModel.View.Id, pnt);
                    var boundingBox = ssi.get_BoundingBox(doc.ActiveView);

                    pnt = new XYZ(pnt.X + (Math.Abs(boundingBox.Max.X - boundingBox.Min.X) * 1.25), pnt.Y, pnt.Z);
                }
                else
                {
                    // For other views, the point first moves right by half the view outline's U
                    // extent, because Viewport.Create takes a centre point. For example, an
                    // outline from -1 to 1 moves it by 1 before placement.
                    pnt = new XYZ(pnt.X + ((Math.Abs(viewModel.View.Outline.Max.U - viewModel.View.Outline.Min.U) / 2) + 0), pnt.Y, pnt.Z);

                    Viewport vp = Viewport.Create(doc, doc.ActiveView.Id, viewModel.View.Id, pnt);
                    vp.ChangeTypeId(v.SelViewportType.Id);

                    var boundingBox = vp.get_BoundingBox(doc.ActiveView);

                    // After placement the point moves right by 0.75 times the viewport's bounding
                    // box width. With the first move, that leaves room before the next view. For
                    // example, a box width of 2 adds 1.5 more.
                    pnt = new XYZ(pnt.X + (Math.Abs(boundingBox.Max.X - boundingBox.Min.X) * 0.75), pnt.Y, pnt.Z);
                }
            }
        }

        /// <summary>
        /// Maps every sheet's number to the sheet, ignoring case. When two numbers differ only by
        /// case, the first sheet the collector returns is kept.
        /// </summary>
        public static Dictionary<string, ViewSheet> GetExistingSheetsByNumber(Document doc)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(GetExistingSheetsByNumber)}");

            Dictionary<string, ViewSheet> sheetsByNumber = new Dictionary<string, ViewSheet>(StringComparer.OrdinalIgnoreCase);

            FilteredElementCollector viewSheets = new FilteredElementCollector(doc);
            viewSheets.OfClass(typeof(ViewSheet));

            foreach (var elem in viewSheets)
            {
                var sheet = (ViewSheet)elem;
                if (!sheetsByNumber.ContainsKey(sheet.SheetNumber))
                    sheetsByNumber[sheet.SheetNumber] = sheet;
            }

            return sheetsByNumber;
        }

        /// <summary>
        /// Returns initialNumber with the first free "_n" suffix, starting at 1, that is not an
        /// existing sheet number and not in reservedCodes. For example, with A101_1 and A101_2
        /// taken it returns "A101_3". The bare initialNumber is never returned.
        /// </summary>
        public static string GetUniqueSheetNumber(
            Dictionary<string, ViewSheet> existingSheets,
            HashSet<string> reservedCodes,
            string initialNumber)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(GetUniqueSheetNumber)}");

            int exNum = 1;
            string proposedCode = initialNumber + "_" + exNum;

            // The case rule comes from the collections passed in. A dictionary built by
            // GetExistingSheetsByNumber ignores case, while reservedCodes follows whatever
            // comparer the caller gave it.
            while (existingSheets.ContainsKey(proposedCode) || reservedCodes.Contains(proposedCode))
            {
                exNum++;
                proposedCode = initialNumber + "_" + exNum;
            }

            return proposedCode;
        }


        /// <summary>
        /// After confirmation, deletes the sheet in its own transaction and then removes its model
        /// from its subsort group. That group is set by RefreshSheets or
        /// InsertSheetViewsAndUpdateModel.
        /// </summary>
        public static void DeleteSheet(Document doc, ViewSheetModel vsm)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(DeleteSheet)}");

            if (MessageBox.Show("Delete sheet '" + vsm.ViewSheetTitle + "' ?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                using (Transaction t = new Transaction(doc, "Delete Sheet"))
                {
                    t.Start();
                    try
                    {
                        doc.Delete(vsm.ViewSheet.Id);
                        t.Commit();
                        // The panel model is removed only after Commit succeeds, so a failed
                        // delete leaves the list unchanged.
                        vsm.SheetSubsortGroup.Sheets.Remove(vsm);
                    }
                    catch (Exception ex)
                    {
                        // A failed delete is rolled back and reported as most likely caused by the
                        // sheet being open.
                        t.RollBack();
                        MessageBox.Show("Unable to delete sheet. Please ensure sheet is closed.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                        Logger.LogWarning(ex);
                    }
                }
            }
        }

        /// <summary>
        /// Rebuilds the panel's option sets and its full sheet tree: sheets sorted by title,
        /// grouped by Sheet Sort, then by Sheet Subsort, with each group ordered by name. Each
        /// sheet's master set views are listed sorted by option set code and then source view name.
        /// </summary>
        public static void RefreshSheets(Document doc, QuickSheetsPanel vQuickSheets)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(RefreshSheets)}");

            vQuickSheets.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            // callers expect OptSets to be populated, so use empty, harmless collection as failure case
            if (string.IsNullOrWhiteSpace(vQuickSheets.lspecFile))
            {
                Logger.LogWarning("GarbeRen XML file path is not configured");
                vQuickSheets.OptSets = new ObservableCollection<OptSet>();
            }
            else if (!System.IO.File.Exists(vQuickSheets.lspecFile))
            {
                Logger.LogWarning($"GarbeRen XML file does not exist: {vQuickSheets.lspecFile}");
                vQuickSheets.OptSets = new ObservableCollection<OptSet>();
            }
            else
            {
                try
                {
                    // Any exception while reading the XML is logged without its details, and the
                    // panel falls back to an empty list.
                    vQuickSheets.OptSets = new ObservableCollection<OptSet>(GarbeRenXml.GetOptSets(vQuickSheets.lspecFile).ToList());
                }
                catch (Exception)
                {
                    Logger.LogWarning($"Error loading GarbeRen XML file: {vQuickSheets.lspecFile}");
                    vQuickSheets.OptSets = new ObservableCollection<OptSet>();
                }
            }

            var allViewModels = new List<ViewSheetModel>();

            FilteredElementCollector viewSheets = new FilteredElementCollector(doc);
            viewSheets.OfClass(typeof(ViewSheet));

            foreach (ViewSheet vs in viewSheets)
            {
                var vsm = new ViewSheetModel(vs);
                allViewModels.Add(vsm);
            }

            // Only placed views with a valid master set view entity, under the current or the old
            // schema, become view models. SetViewModelOptionProperties skips the rest.
            foreach (ViewSheetModel vsm in allViewModels)
            {
                ISet<ElementId> placedViews = vsm.ViewSheet.GetAllPlacedViews();
                foreach (ElementId viewId in placedViews)
                {
                    Element elem = doc.GetElement(viewId);

                    IElementDao dao = ElementDaoFactory.Create(elem);
                    IEntityDao ent = dao.GetEntity(SchemaProvider.MasterSetViewSchema());
                    IEntityDao ent2 = dao.GetEntity(SchemaProvider.MasterSetDataSchema());

                    if (!ent.IsValid())
                        ent = dao.GetEntity(SchemaProvider.MasterSetViewSchema_Old());

                    SetViewModelOptionProperties(elem, vsm, ent, ent2);
                }

                // Sort values are read before grouping below, and missing ones become "???", so
                // the grouping keys are never null.
                SetSheetSortProperties(vsm);
                vsm.Number = vsm.ViewSheet.SheetNumber;
                vsm.Name = vsm.ViewSheet.Name;
                vsm.Views = new ObservableCollection<ViewModel>(vsm.Views.OrderBy(vmTmp => vmTmp.OptSetCode).ThenBy(vmTmp => vmTmp.SourceViewName).ToList());
            }

            var orderedViewModels = allViewModels.OrderBy(s => s.ViewSheetTitle);

            vQuickSheets.MasterSetSheets = new ObservableCollection<ViewSheetModel>(orderedViewModels.ToList());
            vQuickSheets.SheetGroups = new ObservableCollection<SheetSortGroup>();

            // Grouping reads MasterSetSheets, which is already sorted by title, so sheets inside
            // each subsort group keep title order.
            var groupedViewModels = vQuickSheets.MasterSetSheets.GroupBy(
                svm => svm.SheetSort,
                (GroupName, GroupedItems) => new
                {
                    GroupName = GroupName,
                    SheetSortViews = GroupedItems
                }).OrderBy(a => a.GroupName);

            foreach (var g in groupedViewModels)
            {
                SheetSortGroup ssg = new SheetSortGroup(g.GroupName);

                var subsortGroup = g.SheetSortViews.GroupBy(
                    svm => svm.SheetSubsort,
                    (GroupName, GroupedItems) => new
                    {
                        GroupName = GroupName,
                        SheetSubsortViews = GroupedItems
                    }).OrderBy(a => a.GroupName);

                foreach (var h in subsortGroup)
                {
                    SheetSubsortGroup ssg2 = new SheetSubsortGroup(h.GroupName);
                    foreach (var vm in h.SheetSubsortViews)
                    {
                        ssg2.Sheets.Add(vm);
                        // Each sheet model keeps a reference to its subsort group so DeleteSheet
                        // and InsertSheetViewsAndUpdateModel can change that group's list
                        // directly.
                        vm.SheetSubsortGroup = ssg2;
                    }

                    ssg.SheetSubsorts.Add(ssg2);
                }

                vQuickSheets.SheetGroups.Add(ssg);
            }
        }

        /// <summary>
        /// Copies the sheet's parameters named exactly "Sheet Sort" and "Sheet Subsort" into the
        /// model, matching names case-sensitively. A value left null or empty becomes "???".
        /// </summary>
        public static void SetSheetSortProperties(ViewSheetModel vsm)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(SetSheetSortProperties)}");

            IList<Parameter> elemParams = vsm.ViewSheet.GetOrderedParameters();
            foreach (Parameter par in elemParams)
            {
                // If several parameters share a name, the last one in GetOrderedParameters order
                // wins.
                if (par.Definition.Name == "Sheet Sort")
                    vsm.SheetSort = par.AsString();
                else if (par.Definition.Name == "Sheet Subsort")
                    vsm.SheetSubsort = par.AsString();
            }

            if (string.IsNullOrEmpty(vsm.SheetSort))
                vsm.SheetSort = "???";

            if (string.IsNullOrEmpty(vsm.SheetSubsort))
                vsm.SheetSubsort = "???";
        }

        /// <summary>
        /// Adds a ViewModel to the sheet model for a placed view, but only when ent, the master set
        /// view entity, is valid. The option fields come from ent2, the data schema entity, with
        /// "???" for missing values.
        /// </summary>
        private static void SetViewModelOptionProperties(Element elem, ViewSheetModel vsm, IEntityDao ent, IEntityDao ent2)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(SetViewModelOptionProperties)}");

            if (!ent.IsValid())
                return;

            // The cast to View holds because the ids come from GetAllPlacedViews. NewSourceView
            // and NewOptSet start null, so a freshly loaded view has no pending change.
            ViewModel vm = new ViewModel((View)elem)
            {
                ParentSheet = vsm.ViewSheet,
                NewSourceView = null,
                NewOptSet = null
            };

            try
            {
                vm.OptSetCode = InputValidationHelper.GetFieldValue<string>(ent2, "OptionSetCode");
                vm.SourceViewName = InputValidationHelper.GetFieldValue<string>(ent2, "SourceViewName");
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            if (string.IsNullOrEmpty(vm.OptSetCode))
                vm.OptSetCode = "???";

            if (string.IsNullOrEmpty(vm.SourceViewName))
                vm.SourceViewName = "???";

            vsm.Views.Add(vm);
        }

        /// <summary>
        /// Shows the CloneSheet dialog and, on OK, creates a new sheet from the dialog's name,
        /// number and sort values in one transaction. It copies viewports, schedules and other
        /// sheet elements from the source sheet, activates the new sheet, and then updates the
        /// panel.
        /// </summary>
        public static void CloneSheet(Document doc, ViewSheetModel vsm, UIApplication app, QuickSheetsPanel vQuickSheets)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(CloneSheet)}");

            ViewSheet cloneSheet = null;

            try
            {
                var optSets = vQuickSheets.OptSets;
                CloneSheet cloneSheetDialog = new CloneSheet(doc, vsm, optSets);

                if (cloneSheetDialog.ShowDialog() == true)
                {
                    using (Transaction t = new Transaction(doc, "Create a new ViewSheet"))
                    {
                        t.Start();

                        try
                        {
                            // InvalidElementId creates the sheet without a title block.
                            cloneSheet = ViewSheet.Create(doc, ElementId.InvalidElementId);
                            cloneSheet.Name = cloneSheetDialog.Sheet.Name;
                            cloneSheet.SheetNumber = cloneSheetDialog.Sheet.Number;

                            SetSheetStringParameter(cloneSheet, "Sheet Sort", cloneSheetDialog.Sheet.SheetSort);
                            SetSheetStringParameter(cloneSheet, "Sheet Subsort", cloneSheetDialog.Sheet.SheetSubsort);

                            // Errors while copying views and elements are logged and the
                            // transaction still commits, so the new sheet is kept even if some
                            // content was not copied.
                            try
                            {
                                CopyViewportsToSheet(doc, vsm, cloneSheet, cloneSheetDialog.Sheet.Views);
                                // Both helpers use only the dialog's unchecked view models that
                                // match a view on the source sheet. Checked ones are not copied.
                                PlaceNewSchedulesOnSheet(doc, vsm, cloneSheet, cloneSheetDialog.Sheet.Views);

                                try
                                {
                                    CopyNonViewportsAndSchedules(doc, vsm, cloneSheet);
                                }
                                catch (Exception ex)
                                {
                                    Logger.LogWarning(ex);
                                }
                            }
                            catch (Exception ex)
                            {
                                Logger.LogWarning(ex);
                            }

                            t.Commit();
                        }
                        catch (Exception ex)
                        {
                            t.RollBack();
                            MessageBox.Show("Unable to clone sheet.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                            Logger.LogWarning(ex);
                        }
                    }

                    try
                    {
                        // Activation is attempted only after the transaction block ends, and a
                        // failure there is logged without undoing the new sheet.
                        if (cloneSheet is not null)
                            app.ActiveUIDocument.ActiveView = cloneSheet;
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning($"Sheet created successfully but unable to activate: {ex.Message}");
                    }

                    // If sort and subsort match the original's, ignoring case, the new model is
                    // put into the original's subsort group directly. Otherwise the whole tree is
                    // rebuilt so the sheet appears under its new groups.
                    if (string.Compare(cloneSheetDialog.Sheet.SheetSort.ToLower(), cloneSheetDialog.OriginalSheet.SheetSort.ToLower()) == 0 &&
                        string.Compare(cloneSheetDialog.Sheet.SheetSubsort.ToLower(), cloneSheetDialog.OriginalSheet.SheetSubsort.ToLower()) == 0)
                    {
                        InsertClonedSheetModel(doc, cloneSheet, cloneSheetDialog);
                    }
                    else
                    {
                        RefreshSheets(doc, vQuickSheets);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("cloning sheet");
                Logger.LogError(nameof(CloneSheet), ex);
            }
        }

        /// <summary>
        /// Sets the first parameter the sheet has under the given name. If the sheet has no such
        /// parameter, nothing is set and no error is raised.
        /// </summary>
        private static void SetSheetStringParameter(ViewSheet sheet, string parameterName, string value)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(SetSheetStringParameter)}");

            IList<Parameter> elemParams = sheet.GetParameters(parameterName);
            if (elemParams != null && elemParams.Count > 0)
            {
                Parameter param = elemParams[0];
                param.Set(value);
            }
        }

        /// <summary>
        /// Builds a model for the new sheet from the dialog values and adds it to the same subsort
        /// group as the source sheet's model. This is only valid when CloneSheet found the sort
        /// values unchanged.
        /// </summary>
        private static void InsertClonedSheetModel(Document doc, ViewSheet newSheet, CloneSheet cloneSheetDialog)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(InsertClonedSheetModel)}");

            ViewSheetModel orig_vsm = cloneSheetDialog.OriginalSheet;
            ViewSheetModel vsm = new ViewSheetModel(newSheet);
            vsm.SheetSort = cloneSheetDialog.Sheet.SheetSort;
            vsm.SheetSubsort = cloneSheetDialog.Sheet.SheetSubsort;
            vsm.Number = cloneSheetDialog.Sheet.Number;
            vsm.Name = cloneSheetDialog.Sheet.Name;

            InsertSheetViewsAndUpdateModel(doc, newSheet, vsm, orig_vsm.SheetSubsortGroup);
        }

        /// <summary>
        /// Rebuilds the sheet model's view list from the sheet's placed views and, when a subsort
        /// group is given, attaches the model to it. It then re-sorts that group's sheets by number
        /// and then name. With no group passed, vsm.SheetSubsortGroup must already be set, as it is
        /// for models built by RefreshSheets.
        /// </summary>
        private static void InsertSheetViewsAndUpdateModel(Document doc, ViewSheet sheet, ViewSheetModel vsm,
            SheetSubsortGroup subsortGroup = null)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(InsertSheetViewsAndUpdateModel)}");

            if (string.IsNullOrEmpty(vsm.SheetSort))
                vsm.SheetSort = "???";

            if (string.IsNullOrEmpty(vsm.SheetSubsort))
                vsm.SheetSubsort = "???";

            // The list is replaced rather than added to, so calling this again after an edit does
            // not duplicate views.
            vsm.Views = new ObservableCollection<ViewModel>();
            ISet<ElementId> placedViewports = sheet.GetAllPlacedViews();
            foreach (ElementId viewID in placedViewports)
            {
                Element elem = doc.GetElement(viewID);

                IElementDao dao = ElementDaoFactory.Create(elem);
                IEntityDao ent = dao.GetEntity(SchemaProvider.MasterSetViewSchema());
                IEntityDao ent2 = dao.GetEntity(SchemaProvider.MasterSetDataSchema());

                if (!ent.IsValid())
                    ent = dao.GetEntity(SchemaProvider.MasterSetViewSchema_Old());

                SetViewModelOptionProperties(elem, vsm, ent, ent2);
            }

            if (subsortGroup is not null)
            {
                vsm.SheetSubsortGroup = subsortGroup;
                vsm.SheetSubsortGroup.Sheets.Add(vsm);
            }

            // The group's Sheets collection is replaced with a sorted copy, so any holder of the
            // old collection no longer sees changes.
            vsm.SheetSubsortGroup.Sheets = new ObservableCollection<ViewSheetModel>(vsm.SheetSubsortGroup.Sheets.OrderBy(vsmTmp => vsmTmp.Number).ThenBy(vsmTmp => vsmTmp.Name).ToList());
        }

        /// <summary>
        /// Copies every non-type element the collector returns for the source sheet view, other
        /// than viewports and schedule instances, onto the target sheet. Those two kinds are placed
        /// by CopyViewportsToSheet and PlaceNewSchedulesOnSheet.
        /// </summary>
        private static void CopyNonViewportsAndSchedules(Document doc, ViewSheetModel sourceSheet, ViewSheet targetSheet)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(CopyNonViewportsAndSchedules)}");

            ICollection<ElementId> ids = new List<ElementId>();

            FilteredElementCollector col = new FilteredElementCollector(doc, sourceSheet.ViewSheet.Id);
            col.WhereElementIsNotElementType();
            foreach (Element elem in col.ToElements())
            {
                if ((elem is Viewport) ||
                    (elem is ScheduleSheetInstance))
                {
                    continue;
                }

                ids.Add(elem.Id);
            }

            // CopyElements is called only when there is something to copy. The null transform and
            // options use the view-to-view overload's defaults.
            if (ids.Count > 0)
                ElementTransformUtils.CopyElements(sourceSheet.ViewSheet, ids, targetSheet, null, null);
        }

        /// <summary>
        /// For each schedule instance on the source sheet whose schedule matches an unchecked view
        /// model that has a NewView, places NewView at the same point on the target sheet. With
        /// replace true, as EditSheet uses, the original instance is then deleted.
        /// </summary>
        private static void PlaceNewSchedulesOnSheet(Document doc, ViewSheetModel sourceSheet,
                    ViewSheet targetSheet, ObservableCollection<ViewModel> sheetViews, bool replace = false)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(PlaceNewSchedulesOnSheet)}");

            FilteredElementCollector col = new FilteredElementCollector(doc, sourceSheet.ViewSheet.Id);
            col.OfClass(typeof(ScheduleSheetInstance));

            foreach (Element elem in col.ToElements())
            {
                ScheduleSheetInstance ssi = (ScheduleSheetInstance)elem;

                var matches = sheetViews.Where(vmTmp => vmTmp.View.Id == ssi.ScheduleId && (vmTmp.IsChecked is false));

                if (matches.Count() > 0)
                {
                    ViewModel vm = matches.ElementAtOrDefault(0);

                    // An unchecked model without a replacement view is skipped, so that schedule
                    // is not placed.
                    if (vm.NewView is null)
                        continue;

                    ScheduleSheetInstance.Create(doc, targetSheet.Id, vm.NewView.Id, ssi.Point);

                    if (replace)
                        doc.Delete(ssi.Id);
                }
            }
        }

        /// <summary>
        /// Places views from the source sheet onto the target sheet at the same box centres with
        /// the same viewport types. Legend viewports are placed as they are, since the same legend
        /// can appear on several sheets. Other viewports are placed only when they match an
        /// unchecked view model, and then NewView is placed in their stead.
        /// </summary>
        private static void CopyViewportsToSheet(Document doc, ViewSheetModel sourceSheet, ViewSheet targetSheet, ObservableCollection<ViewModel> sheetViews)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(CopyViewportsToSheet)}");

            FilteredElementCollector col = new FilteredElementCollector(doc, sourceSheet.ViewSheet.Id);
            col.OfClass(typeof(Viewport));

            foreach (Viewport vp in col)
            {
                View vpView = (View)doc.GetElement(vp.ViewId);

                if (vpView.ViewType == ViewType.Legend)
                {
                    try
                    {
                        Viewport newVp = Viewport.Create(doc, targetSheet.Id, vpView.Id, vp.GetBoxCenter());
                        newVp.ChangeTypeId(vp.GetTypeId());
                    }
                    catch (Exception ex)
                    {
                        // A legend that cannot be placed is logged and skipped, and the loop goes
                        // on to the next viewport.
                        Logger.LogWarning(ex);
                        continue;
                    }
                }
                else
                {
                    IEnumerable<ViewModel> matches = sheetViews.Where(vmTmp => vmTmp.View.Id == vp.ViewId && (vmTmp.IsChecked is false));

                    if (matches.Count() > 0)
                    {
                        ViewModel vm = matches.ElementAtOrDefault(0);

                        XYZ v1 = vm.View.ViewDirection;
                        XYZ v2 = vm.NewView.ViewDirection;

                        // The crop box is copied only when both views' ViewDirection strings
                        // match, since the box is tied to that direction. Crop active, crop
                        // visible and scale are copied in every case.
                        if (string.Compare(v1.ToString(), v2.ToString()) == 0)
                            vm.NewView.CropBox = vm.View.CropBox;

                        vm.NewView.CropBoxActive = vm.View.CropBoxActive;
                        vm.NewView.CropBoxVisible = vm.View.CropBoxVisible;
                        vm.NewView.get_Parameter(BuiltInParameter.VIEW_SCALE).Set(vm.View.get_Parameter(BuiltInParameter.VIEW_SCALE).AsInteger());

                        Viewport newVp = Viewport.Create(doc, targetSheet.Id, vm.NewView.Id, vp.GetBoxCenter());
                        newVp.ChangeTypeId(vp.GetTypeId());
                    }
                }
            }
        }

        /// <summary>
        /// Reuses the CloneSheet dialog in edit mode to rename, renumber and re-sort an existing
        /// sheet in one transaction. It swaps viewports and schedules for any replacement views
        /// chosen, then patches the panel model or rebuilds it.
        /// </summary>
        public static void EditSheet(Document doc, ViewSheetModel vsm, QuickSheetsPanel vQuickSheets)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(EditSheet)}");

            try
            {
                ObservableCollection<GarbeRen.Common.Models.OptSet> optSets = vQuickSheets.OptSets;

                GarbeRen.Revit.Views.CloneSheet cloneSheetDialog = new GarbeRen.Revit.Views.CloneSheet(doc, vsm, optSets);

                //Clone, but set some parameters first...
                cloneSheetDialog.IsEditMode = true;
                cloneSheetDialog.Title = "Edit Sheet";

                if (cloneSheetDialog.ShowDialog() == true)
                {
                    using (Transaction t = new Transaction(doc, "Edit Sheet"))
                    {
                        t.Start();

                        try
                        {
                            vsm.ViewSheet.Name = cloneSheetDialog.Sheet.Name;
                            vsm.ViewSheet.SheetNumber = cloneSheetDialog.Sheet.Number;

                            SetSheetStringParameter(vsm.ViewSheet, "Sheet Sort", cloneSheetDialog.Sheet.SheetSort);
                            SetSheetStringParameter(vsm.ViewSheet, "Sheet Subsort", cloneSheetDialog.Sheet.SheetSubsort);

                            // A failure while replacing views is reported and logged, but the
                            // rename and sort changes still commit.
                            try
                            {
                                ReplaceSheetViewports(doc, vsm.ViewSheet, cloneSheetDialog.Sheet.Views);
                                // replace is true here because source and target are the same
                                // sheet, so each old schedule instance is deleted after its
                                // replacement is placed.
                                PlaceNewSchedulesOnSheet(doc, vsm, vsm.ViewSheet, cloneSheetDialog.Sheet.Views, true);
                            }
                            catch (Exception ex)
                            {
                                MessageBox.Show("An error occurred while editing sheet. The error has been logged for further investigation.");
                                Logger.LogWarning(ex);
                            }

                            t.Commit();

                            //we need to determine if the sort criteria changed in order to establish whether we need to move the item in the platform or not...
                            if (string.Compare(cloneSheetDialog.Sheet.SheetSort.ToLower(), cloneSheetDialog.OriginalSheet.SheetSort.ToLower()) == 0 &&
                                string.Compare(cloneSheetDialog.Sheet.SheetSubsort.ToLower(), cloneSheetDialog.OriginalSheet.SheetSubsort.ToLower()) == 0)
                            {

                                vsm.Number = cloneSheetDialog.Sheet.Number;
                                vsm.Name = cloneSheetDialog.Sheet.Name;
                                vsm.ViewSheetTitle = vsm.Number + " - " + vsm.Name;
                                // The sheet's view list is rebuilt from its new placed views. No
                                // group is passed, so the model stays in its current subsort group
                                // and that group is re-sorted.
                                InsertSheetViewsAndUpdateModel(doc, vsm.ViewSheet, vsm);
                            }
                            else
                            {
                                RefreshSheets(doc, vQuickSheets);
                            }

                        }
                        catch (Exception ex)
                        {
                            // After a rollback the panel is rebuilt, so the models match the
                            // unchanged document again.
                            t.RollBack();
                            MessageBox.Show("Unable to edit sheet.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                            Logger.LogWarning(ex);
                            RefreshSheets(doc, vQuickSheets);
                        }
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
        /// For each non-legend viewport on the sheet that matches a view model: the viewport is
        /// deleted when the model has a NewView or is checked. When there is a NewView, it takes
        /// the old viewport's centre and type. A checked model without a NewView therefore just
        /// removes the view from the sheet.
        /// </summary>
        private static void ReplaceSheetViewports(Document doc, ViewSheet sheet, ObservableCollection<ViewModel> viewModels)
        {
            Logger.LogDebug($"{nameof(SheetTools)}.{nameof(ReplaceSheetViewports)}");

            FilteredElementCollector col = new FilteredElementCollector(doc, sheet.Id);
            col.OfClass(typeof(Viewport));

            foreach (Viewport vp in col.ToElements())
            {
                View vpView = (View)doc.GetElement(vp.ViewId);

                if (vpView.ViewType == ViewType.Legend)
                {
                    continue;
                }

                List<ViewModel> matchedViewModels = EnumerableExtensions.ToList(viewModels.Where(vmTmp => vmTmp.View.Id == vp.ViewId));

                if (matchedViewModels.Count > 0)
                {
                    ViewModel vm = matchedViewModels[0];

                    // Centre and type are read before the viewport can be deleted, because the new
                    // viewport needs them afterwards.
                    var center = vp.GetBoxCenter();
                    var typeId = vp.GetTypeId();

                    if (vm.NewView is not null || vm.IsChecked.GetValueOrDefault())
                        doc.Delete(vp.Id);

                    if (vm.NewView is not null)
                    {
                        // Unlike CopyViewportsToSheet, the crop box is copied here without
                        // comparing view directions, and the scale is not copied.
                        vm.NewView.CropBox = vm.View.CropBox;
                        vm.NewView.CropBoxActive = vm.View.CropBoxActive;
                        vm.NewView.CropBoxVisible = vm.View.CropBoxVisible;

                        Viewport newVp = Viewport.Create(doc, sheet.Id, vm.NewView.Id, center);
                        newVp.ChangeTypeId(typeId);
                    }
                }
            }
        }
    }
}
