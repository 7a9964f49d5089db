/*
 * Reads and writes settings kept as extensible storage entities on a document's views, project
 * information and other elements. The list getters and savers hand the work to a new
 * DocumentSettingDao, and every write goes through Modify with a short label. GetViewGroups builds
 * the grouped, checkable view trees that the settings dialogs show, and SaveViewGroups writes the
 * check marks back as marker entities. For export views it also writes the option set codes each
 * view belongs to. The automatic dimension part reads and writes spacing and hide entities on the
 * project information, and per-view dimension entities on solve views. The view-level saves clear
 * each view's entities before writing back only those of checked views.
 */
using System.Collections.ObjectModel;
using System.Xml.Linq;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Settings kept on the document's views, sheet sets, link types and wall types: the lists come
    /// from DocumentSettingDao, the view groups of the settings dialogs are built and saved here.
    /// </summary>
    public static partial class SettingTools
    {
        #region Lists kept on the document's elements (DocumentSettingDao)
        /// <summary>
        /// Each getter builds its own DocumentSettingDao on the document and turns the result into
        /// a list, so callers get a list they can change freely; ForEdit is passed to the DAO as it
        /// is.
        /// </summary>
        public static List<ViewModel> GetSolveViews(Document doc, bool ForEdit) => new DocumentSettingDao(doc).GetSolveViews(ForEdit).ToList();

        public static List<ViewModel> GetSolveElevationViews(Document doc, bool ForEdit) => new DocumentSettingDao(doc).GetSolveElevationViews(ForEdit).ToList();

        public static List<ViewModel> GetExportViews(Document doc, bool ForEdit) => new DocumentSettingDao(doc).GetExportViews(ForEdit).ToList();

        public static List<ViewModel> GetExport3DViews(Document doc) => new DocumentSettingDao(doc).GetExport3DViews().ToList();

        /// <summary>
        /// Each save or delete is wrapped in Modify with its own label, and the DAO is created
        /// inside the callback, so the write runs within whatever Modify sets up around it.
        /// </summary>
        public static void SaveExport3DViews(Document doc, List<ViewModel> views) =>
            Modify(doc, "Save 3D export views", () => new DocumentSettingDao(doc).SaveExport3DViews(views));

        public static List<LotJobSheetSet> GetLotJobSheetSets(Document doc) => new DocumentSettingDao(doc).GetLotJobSheetSets().ToList();

        public static List<LotJobSheetSet> GetFilteredLotJobSheetSets(Document doc) => new DocumentSettingDao(doc).GetFilteredLotJobSheetSets().ToList();

        public static void SaveLotJobSheetSets(Document doc, List<LotJobSheetSet> sets) =>
            Modify(doc, "Save lot job sheet sets", () => new DocumentSettingDao(doc).SaveLotJobSheetSets(sets));

        public static void DeleteLotJobSheetSets(Document doc, List<LotJobSheetSet> sets) =>
            Modify(doc, "Delete lot job sheet sets", () => new DocumentSettingDao(doc).DeleteLotJobSheetSets(sets));

        public static List<LinkedFile> GetRevitLinkedFiles(Document doc) => new DocumentSettingDao(doc).GetRevitLinkedFiles().ToList();

        public static void SaveRevitLinkedFiles(Document doc, List<LinkedFile> files) =>
            Modify(doc, "Save linked file options", () => new DocumentSettingDao(doc).SaveRevitLinkedFiles(files));

        public static void DeleteRevitLinkedFiles(Document doc, LinkedFile file) =>
            Modify(doc, "Delete linked file option", () => new DocumentSettingDao(doc).DeleteRevitLinkedFiles(file));

        public static List<CADLinkedFile> GetCADLinkedFiles(Document doc) => new DocumentSettingDao(doc).GetCADLinkedFiles().ToList();

        public static void SaveCADLinkedFiles(Document doc, List<CADLinkedFile> files) =>
            Modify(doc, "Save CAD link options", () => new DocumentSettingDao(doc).SaveCADLinkedFiles(files));

        public static void DeleteCADLinkedFiles(Document doc, CADLinkedFile file) =>
            Modify(doc, "Delete CAD link option", () => new DocumentSettingDao(doc).DeleteCADLinkedFiles(file));

        public static List<WallTypeModel> GetWallTypes(Document doc) => new DocumentSettingDao(doc).GetWallTypes().ToList();

        public static void SaveWallTypeIntAutoDimWallModes(Document doc, List<WallTypeModel> wallTypes) =>
            Modify(doc, "Save wall type dimension modes", () => new DocumentSettingDao(doc).SaveWallTypeIntAutoDimWallModes(wallTypes));
        #endregion

        #region View groups of the settings dialogs
        /// <summary>
        /// Only SolveViews selects the solve view marker; every other group type, export included,
        /// uses the export view marker schema.
        /// </summary>
        private static SchemaDto ViewMarkerSchema(ViewGroupType type, ElementDao element) =>
            type == ViewGroupType.SolveViews ? SchemaProvider.SolveViewSchema(element) : SchemaProvider.ExportViewSchema(element);

        /// <summary>
        /// Groups views by their view type. A view is checked when it carries the solve (or export)
        /// marker; for solve views the primary solve view is flagged, for export views the option
        /// sets stored on the view are looked up in xdoc (the project's garberen.xml). A group is
        /// checked, unchecked or mixed after its views. With showError, a failure is also shown to
        /// the user; the groups read so far are returned.
        /// </summary>
        public static List<ViewGroup> GetViewGroups(XDocument xdoc, Document doc, ViewGroupType type, List<ViewModel> views, List<ViewModel> solveViews = null, bool showError = false)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(GetViewGroups)}");
            var groups = new List<ViewGroup>();
            try
            {
                // The primary solve view id is read from the project settings only for solve
                // views. For export views it stays null, so no view is flagged as primary.
                ElementId primaryId = type == ViewGroupType.SolveViews ? GetElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema()) : null;
                // Option sets are read from xdoc only for export views and only when xdoc is
                // given. Otherwise the list is empty and every view ends with an empty
                // ExportOptionSets.
                List<OptSet> optSets = type == ViewGroupType.ExportViews && xdoc != null ? GarbeRenXml.GetOptSets(xdoc).ToList() : new List<OptSet>();
                // The schema is fetched once, outside the loop, because it is the same for every
                // view.
                SchemaDto optSetsSchema = SchemaProvider.ExportViewOptionSetsSchema();

                foreach (ViewModel view in views)
                {
                    // Each call makes its own view objects, so two trees filled from one list never share a view.
                    var vm = new ViewModel(view.View);
                    var element = ElementDaoFactory.Create(vm.View);
                    // A view counts as checked when it holds a valid entity of the marker schema;
                    // the marker's fields are never read.
                    vm.IsChecked = element.GetEntity(ViewMarkerSchema(type, element)).IsValid();
                    if (type == ViewGroupType.SolveViews)
                        vm.IsPrimarySolveView = primaryId != null && vm.View.Id == primaryId;
                    else
                    {
                        IEntityDao stored = element.GetEntity(optSetsSchema);
                        // A view with no stored entity gets an empty code list, so no option set
                        // matches it.
                        IList<string> codes = stored.IsValid() ? stored.Get<IList<string>>("OptionSets") : new List<string>();
                        // Stored codes are matched against the option sets in xdoc, and the result
                        // keeps xdoc's order. Example: the view stores A and C, xdoc has A and B,
                        // so the view shows only A. Codes with no set in xdoc are dropped from
                        // view.
                        vm.ExportOptionSets = new ObservableCollection<OptSet>(optSets.Where(o => codes.Contains(o.Code)));
                    }

                    // Groups are keyed by the view model's ViewType name. The first view of each
                    // name creates the group, which also takes the Revit view type; the views keep
                    // the order of the input list.
                    ViewGroup group = groups.FirstOrDefault(g => g.Name == vm.ViewType);
                    if (group == null)
                    {
                        group = new ViewGroup(vm.ViewType) { ViewType = vm.View.ViewType };
                        groups.Add(group);
                    }
                    group.Views.Add(vm);
                }

                foreach (ViewGroup group in groups)
                {
                    int checkedViews = group.Views.Count(v => v.IsChecked == true);
                    // Each group gets a three-state check. With 3 views: 0 checked gives false, 3
                    // checked gives true, 1 or 2 checked gives null (mixed). A group always has at
                    // least one view, because groups are only created to hold one.
                    group.IsChecked = checkedViews == 0 ? false : checkedViews == group.Views.Count ? true : null;
                }
            }
            catch (Exception ex)
            {
                // An exception ends the loop, so the group states below are not computed. The
                // groups built so far are still returned, sorted.
                Logger.LogWarning(ex);
                if (showError) Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading view settings");
            }
            // Groups are returned sorted by name; within a group the input order stays.
            return groups.OrderBy(g => g.Name).ToList();
        }

        /// <summary>
        /// Marks the checked views of the groups as solve (or export) views and unmarks the others.
        /// For export views, each view also keeps the codes of the option sets under whose export
        /// tree (optionSetSettings) it is checked.
        /// </summary>
        public static void SaveViewGroups(Document doc, ViewGroupType type, List<ViewGroup> viewGroups, List<OptSetSettings> optionSetSettings = null)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(SaveViewGroups)}");
            // The option sets schema is fetched before Modify, so all views in the callback share
            // it.
            SchemaDto optSetsSchema = SchemaProvider.ExportViewOptionSetsSchema();
            Modify(doc, "Save view settings", () =>
            {
                foreach (ViewModel vm in viewGroups.SelectMany(g => g.Views))
                {
                    var element = ElementDaoFactory.Create(vm.View);
                    SchemaDto marker = ViewMarkerSchema(type, element);
                    // An entity is only added or removed when the view's state differs from its
                    // check. A null (mixed) or false check both count as unchecked and remove the
                    // marker.
                    bool marked = element.GetEntity(marker).IsValid();
                    if (vm.IsChecked == true && !marked) element.SetEntity(EntityDao.EntityDaoFactory.CreateFromSchema(marker));
                    if (vm.IsChecked != true && marked) element.DeleteEntity(marker);

                    // Option set codes are only written for export views, and only when the export
                    // trees are passed in. Otherwise any codes already stored are left as they
                    // are.
                    if (type != ViewGroupType.ExportViews || optionSetSettings == null) continue;
                    // A view's codes are those of every option set whose export tree has that view
                    // checked, matched by element id. Example: checked under sets X and Z but not
                    // Y gives X and Z, in optionSetSettings order.
                    var codes = optionSetSettings
                        .Where(ost => ost.ExportViewGroups.SelectMany(g => g.Views).Any(v => v.IsChecked == true && v.View.Id == vm.View.Id))
                        .Select(ost => ost.OptSet.Code).ToList();
                    // The old codes entity is removed first. An unchecked view, or one checked
                    // under no option set, ends with no codes entity at all.
                    element.DeleteEntity(optSetsSchema);
                    if (vm.IsChecked != true || codes.Count == 0) continue;
                    IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(optSetsSchema);
                    entity.Set<IList<string>>("OptionSets", codes);
                    element.SetEntity(entity);
                }
            });
        }
        #endregion

        #region Automatic dimensions
        /// <summary>
        /// The unit for the length fields of the spacing entity, mapped to a DTO each time it is
        /// read.
        /// </summary>
        private static ForgeTypeIdDto Inches => MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches);

        /// <summary>
        /// The project's overall-dimension spacing and hide rules. skipGetGarbeRenXml leaves the
        /// settings file path empty, for callers that do not need it.
        /// </summary>
        public static AutoDimSpacing GetProjectAutoDimSpacing(Document doc, bool skipGetGarbeRenXml = false)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(GetProjectAutoDimSpacing)}");
            // With skipGetGarbeRenXml the settings file lookup is skipped and AutoDimSpacing gets
            // an empty path.
            string lspecfile = skipGetGarbeRenXml ? "" : GarbeRenDefaults.GetGarbeRenXML(doc);
            return new AutoDimSpacing(doc.ProjectInformation, lspecfile, doc);
        }

        public static void SaveProjectAutoDimSpacing(Document doc, AutoDimSpacing spacing)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(SaveProjectAutoDimSpacing)}");
            // Project-level spacing lives on the ProjectInformation element. The same writer
            // serves single views in SaveViewExtAutoDimSettings.
            Modify(doc, "Save automatic dimension spacing", () => WriteAutoDimSpacing(doc, ElementDaoFactory.Create(doc.ProjectInformation), spacing));
        }

        /// <summary>
        /// Writes the spacing entity (lengths in inches, as AutoDimSpacing reads them) and the hide
        /// entity.
        /// </summary>
        private static void WriteAutoDimSpacing(Document doc, IElementDao element, AutoDimSpacing spacing)
        {
            SchemaDto schema = SchemaProvider.AutoDimSpacingSchema();
            IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
            // Converts the number the user typed, read in the document's display unit system with
            // millimeters passed as the metric unit, to inches. It then stores that number with
            // the inch unit.
            void SetLength(string field, UnitViewModel value) =>
                entity.Set<double>(field, ConverterUnit.FromDisplayToInchesDouble(value.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters), Inches);
            SetLength("FrontOffset", spacing.FrontOffset);
            SetLength("BackOffset", spacing.BackOffset);
            SetLength("LeftOffset", spacing.LeftOffset);
            SetLength("RightOffset", spacing.RightOffset);
            SetLength("FrontSpacing", spacing.FrontSpacing);
            SetLength("BackSpacing", spacing.BackSpacing);
            SetLength("LeftSpacing", spacing.LeftSpacing);
            SetLength("RightSpacing", spacing.RightSpacing);
            element.SetEntity(entity);

            IEntityDao hide = EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.ExtAutoDimHideOverallSchema());
            hide.Set<bool>("HideFront", spacing.HideFrontOverall);
            hide.Set<bool>("HideBack", spacing.HideBackOverall);
            hide.Set<bool>("HideLeft", spacing.HideLeftOverall);
            hide.Set<bool>("HideRight", spacing.HideRightOverall);
            // A null rule is stored as an empty string, so each string field is always written.
            hide.Set<string>("HideFrontRule", spacing.HideFrontOverallRule ?? "");
            hide.Set<string>("HideBackRule", spacing.HideBackOverallRule ?? "");
            hide.Set<string>("HideLeftRule", spacing.HideLeftOverallRule ?? "");
            hide.Set<string>("HideRightRule", spacing.HideRightOverallRule ?? "");
            element.SetEntity(hide);
        }

        /// <summary>
        /// This list drives both halves of the exterior view settings. A view is checked when it
        /// holds any of these entities, and saving removes all of them first. A schema missing here
        /// is neither detected nor cleared.
        /// </summary>
        private static SchemaDto[] ExtAutoDimViewSchemas() => new[]
        {
            SchemaProvider.AutoDimWallTypeSchema(), SchemaProvider.AutoDimOpeningTypeSchema(),
            SchemaProvider.AutoDimSpacingSchema(), SchemaProvider.ExtAutoDimHideOverallSchema(),
            SchemaProvider.ExtOpgAutoDimHideDimensionsSchema(), SchemaProvider.ExtWallAutoDimHideDimensionsSchema(),
            SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema(), SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema()
        };

        /// <summary>
        /// The interior counterpart of ExtAutoDimViewSchemas. It serves the same two uses in
        /// GetIntAutoDimViewGroups and SaveViewIntAutoDimSettings.
        /// </summary>
        private static SchemaDto[] IntAutoDimViewSchemas() => new[]
        {
            SchemaProvider.AutoDimIntTypeSchema(), SchemaProvider.IntAutoDimHideDimensionsSchema(),
            SchemaProvider.IntAutoDimRelocateDimensionsSchema(), SchemaProvider.IntAutoDimWallModeSchema(),
            SchemaProvider.IntAutoDimWallTypeOverridesSchema()
        };

        /// <summary>
        /// The solve views grouped by view type, each with its own dimension settings loaded; a view
        /// is checked when it holds any of the given view-level settings.
        /// </summary>
        private static List<ViewGroup> GetAutoDimViewGroups(Document doc, SchemaDto[] viewSchemas)
        {
            var groups = new List<ViewGroup>();
            // The dimension dialogs list only the views marked as solve views, fetched in display
            // form (ForEdit false).
            foreach (ViewModel vm in GetSolveViews(doc, false))
            {
                // The view model loads its own dimension settings from the view before the check
                // is decided, so the dialog can show them.
                vm.GetAutoDimSettings(doc);
                var element = ElementDaoFactory.Create(vm.View);
                // A view is checked when it holds at least one of the given entities, meaning it
                // overrides some dimension setting of the project.
                vm.IsChecked = viewSchemas.Any(s => element.GetEntity(s).IsValid());
                ViewGroup group = groups.FirstOrDefault(g => g.Name == vm.ViewType);
                if (group == null)
                {
                    group = new ViewGroup(vm.ViewType) { ViewType = vm.View.ViewType };
                    groups.Add(group);
                }
                group.Views.Add(vm);
            }
            // Sorted by group name, as GetViewGroups does.
            return groups.OrderBy(g => g.Name).ToList();
        }

        /// <summary>The views with exterior dimension settings of their own are checked.</summary>
        public static List<ViewGroup> GetExtAutoDimViewGroups(string lspecfile, Document doc)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(GetExtAutoDimViewGroups)}");
            return GetAutoDimViewGroups(doc, ExtAutoDimViewSchemas());
        }

        /// <summary>The views with interior dimension settings of their own are checked.</summary>
        public static List<ViewGroup> GetIntAutoDimViewGroups(string lspecfile, Document doc)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(GetIntAutoDimViewGroups)}");
            return GetAutoDimViewGroups(doc, IntAutoDimViewSchemas());
        }

        /// <summary>
        /// Writes a single-field entity whose only field is named Value; every per-view value
        /// schema below is written this way.
        /// </summary>
        private static void SetValue<T>(IElementDao element, SchemaDto schema, T value)
        {
            IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
            entity.Set<T>("Value", value);
            element.SetEntity(entity);
        }

        /// <summary>
        /// value may be null. Callers write the result only when it is neither null nor empty, so
        /// an empty input leaves the setting unset.
        /// </summary>
        private static string ToInches(Document doc, UnitViewModel value) =>
            ConverterUnit.FromDisplayToInchesString(value?.UserInputTypeString, doc.DisplayUnitSystem, UnitTypeId.Millimeters);

        /// <summary>
        /// Checked views keep their exterior dimension settings (types, spacing and hide rules,
        /// hidden values, relocation factors); unchecked views lose them and follow the project.
        /// </summary>
        public static void SaveViewExtAutoDimSettings(Document doc, List<ViewGroup> viewGroups)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(SaveViewExtAutoDimSettings)}");
            Modify(doc, "Save view dimension settings", () =>
            {
                foreach (ViewModel vm in viewGroups.SelectMany(g => g.Views))
                {
                    var element = ElementDaoFactory.Create(vm.View);
                    // All exterior dimension entities are removed first. An unchecked view then
                    // follows the project, and a checked view keeps only what is written below.
                    foreach (SchemaDto schema in ExtAutoDimViewSchemas()) element.DeleteEntity(schema);
                    if (vm.IsChecked != true) continue;

                    // The ids of the chosen wall and opening dimension types are stored, not the
                    // types.
                    if (vm.AutoDimWallType != null) SetValue(element, SchemaProvider.AutoDimWallTypeSchema(), vm.AutoDimWallType.Id);
                    if (vm.AutoDimOpeningType != null) SetValue(element, SchemaProvider.AutoDimOpeningTypeSchema(), vm.AutoDimOpeningType.Id);
                    // Spacing and hide rules go on the view itself, through the same writer used
                    // for the project.
                    if (vm.AutoDimSpacing != null) WriteAutoDimSpacing(doc, element, vm.AutoDimSpacing);
                    string opgHide = ToInches(doc, vm.ExtOpgAutoDimHideDims);
                    // The hidden value is stored in inches as a string, and only when the
                    // converted text is not empty.
                    if (!string.IsNullOrEmpty(opgHide)) SetValue(element, SchemaProvider.ExtOpgAutoDimHideDimensionsSchema(), opgHide);
                    string wallHide = ToInches(doc, vm.ExtWallAutoDimHideDims);
                    if (!string.IsNullOrEmpty(wallHide)) SetValue(element, SchemaProvider.ExtWallAutoDimHideDimensionsSchema(), wallHide);
                    if (vm.ExtOpgAutoDimRelocateDims)
                        SetValue(element, SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema(), vm.ExtOpgAutoDimRelocateWidthFactor + "," + vm.ExtOpgAutoDimRelocateHeightFactor);
                    if (vm.ExtWallAutoDimRelocateDims)
                        SetValue(element, SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema(), vm.ExtWallAutoDimRelocateWidthFactor + "," + vm.ExtWallAutoDimRelocateHeightFactor);
                }
            });
        }

        /// <summary>
        /// Checked views keep their interior dimension settings (type, hidden values, relocation,
        /// wall mode and wall type overrides); unchecked views lose them.
        /// </summary>
        public static void SaveViewIntAutoDimSettings(Document doc, List<ViewGroup> viewGroups)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(SaveViewIntAutoDimSettings)}");
            Modify(doc, "Save view dimension settings", () =>
            {
                foreach (ViewModel vm in viewGroups.SelectMany(g => g.Views))
                {
                    var element = ElementDaoFactory.Create(vm.View);
                    // As in the exterior save, the interior entities are cleared before the
                    // checked views are written again.
                    foreach (SchemaDto schema in IntAutoDimViewSchemas()) element.DeleteEntity(schema);
                    if (vm.IsChecked != true) continue;

                    if (vm.AutoDimInteriorType != null) SetValue(element, SchemaProvider.AutoDimIntTypeSchema(), vm.AutoDimInteriorType.Id);
                    string hide = ToInches(doc, vm.IntAutoDimHideDims);
                    if (!string.IsNullOrEmpty(hide)) SetValue(element, SchemaProvider.IntAutoDimHideDimensionsSchema(), hide);
                    // Interior relocation stores only the width factor.
                    if (vm.IntAutoDimRelocateDims)
                        SetValue(element, SchemaProvider.IntAutoDimRelocateDimensionsSchema(), vm.IntAutoDimRelocateWidthFactor);
                    // The wall mode is stored only when set and not negative; a negative mode
                    // leaves the view without one.
                    if (vm.IntAutoDimWallMode != null && vm.IntAutoDimWallMode.Value >= 0)
                        SetValue(element, SchemaProvider.IntAutoDimWallModeSchema(), vm.IntAutoDimWallMode.Value);

                    SchemaDto overrideSchema = SchemaProvider.IntAutoDimWallTypeOverrideSchema();
                    IList<Entity> overrides = new List<Entity>();
                    // Only wall types checked at view level with a mode set become overrides. Each
                    // one records the wall type's id and its mode value.
                    foreach (WallTypeModel wt in vm.IntAutoDimWallTypes.Where(w => w.IsCheckedViewLevel && w.IntAutoDimWallMode != null))
                    {
                        IEntityDao item = EntityDao.EntityDaoFactory.CreateFromSchema(overrideSchema);
                        item.Set<ElementId>("WallTypeId", wt.WallType.Id);
                        item.Set<int>("Value", wt.IntAutoDimWallMode.Value);
                        // The list field holds Revit Entity values, so the wrapped Entity is taken
                        // out of each DAO item.
                        overrides.Add((Entity)item.WrappedObject);
                    }
                    // The overrides entity is written for every checked view, even with an empty
                    // list. It also stores whether the project's wall type overrides are ignored.
                    IEntityDao wallTypes = EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.IntAutoDimWallTypeOverridesSchema());
                    wallTypes.Set<bool>("IgnoreProjectWallTypeOverrides", vm.IgnoreProjIntAutoDimWallTypes);
                    wallTypes.Set<IList<Entity>>("WallTypeOverrides", overrides);
                    element.SetEntity(wallTypes);
                }
            });
        }
        #endregion
    }
}
