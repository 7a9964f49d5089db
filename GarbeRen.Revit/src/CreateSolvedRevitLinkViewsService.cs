/*
 * Creates copies of the views ticked in a dialog. Each copy is for one solved option set, is named
 * after its source view plus the option set code, and shows only the Revit links that belong to
 * that option set and source file. CreateSolvedRevitLinkViews checks that GarbeRen is available
 * and that the XML setting is filled, then shows the dialog with the Revit main window as owner.
 * On confirmation it gathers the lowest level, the first area scheme, the link types, the project
 * information element and three schemas into one ProcessViewContext. Inside a single transaction,
 * ProcessView walks the option sets, and VerifyView creates each missing view, tags it with
 * storage entities, hides foreign links and fills mapped parameters. Counters kept in the context
 * feed the closing summary dialog.
 */
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Factories;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Interop;

namespace GarbeRen.Revit
{
    /// <summary>
    /// The field v is assigned only in CreateSolvedRevitLinkViews, and ProcessView and
    /// FindViewTemplate read it. The helper methods therefore rely on that method having shown the
    /// dialog first.
    /// </summary>
    public class CreateSolvedRevitLinkViewsService
    {
        public Autodesk.Revit.DB.Document doc;
        public UIApplication uiapp;
        public UIDocument uiDoc;
        /// <summary>
        /// The dialog from the current run. Its filtered local and cloud option sets and its view
        /// groups decide which views are created.
        /// </summary>
        public GarbeRen.Revit.Views.CreateSolvedRevitLinkViews v;

        /// <summary>
        /// Only stores the three references; nothing is read from the document until
        /// CreateSolvedRevitLinkViews runs.
        /// </summary>
        public CreateSolvedRevitLinkViewsService(Autodesk.Revit.DB.Document _doc, UIApplication _uiapp, UIDocument _uiDoc)
        {
            doc = _doc;
            uiapp = _uiapp;
            uiDoc = _uiDoc;
        }

        /// <summary>
        /// Returns early without opening a transaction when GarbeRen is unavailable, when the XML
        /// setting is empty, or when the dialog is not confirmed. Every exception, including those
        /// thrown inside the transaction, ends in Logger.HandleAndLogCriticalException and goes no
        /// further.
        /// </summary>
        public void CreateSolvedRevitLinkViews()
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(CreateSolvedRevitLinkViews)}");

            try
            {
                // The result is read as a pair: item 0 says whether GarbeRen is available, and item
                // 1 is the message to show when it is not.
                dynamic result = SettingTools.IsGarbeRenAvailable(doc);
                if (result[0] == false)
                {
                    MessageBox.Show((string)result[1], "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                    return;
                }

                string vXML = GarbeRenDefaults.GetGarbeRenXML(doc);
                if (string.IsNullOrEmpty(vXML))
                {
                    Logger.LogWarning("Unable to retrieve GarbeRen XML path. The document may not be properly configured for GarbeRen.");
                    MessageBox.Show("Unable to retrieve GarbeRen XML path. The document may not be properly configured for GarbeRen.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return;
                }

                var projDir = GarbeRenDefaults.GetProjectDir(doc);

                v = new GarbeRen.Revit.Views.CreateSolvedRevitLinkViews(doc);

                // Giving the WPF dialog the Revit main window handle as owner keeps it modal to
                // Revit and in front of it.
                var helper = new WindowInteropHelper(v);
                helper.Owner = uiapp.MainWindowHandle;
                // ShowDialog returns a nullable bool. Only true goes on, so cancelling or closing
                // the window (false or null) leaves the document unchanged.
                var res = v.ShowDialog();

                if (res == true)
                {
                    // Both counters start at zero and are copied into the context. VerifyView
                    // raises them there, and they are read back after ProcessView for the summary
                    // text.
                    var NumSelected = 0;
                    var NumViewsCreated = 0;

                    var schemMasterSetView = SchemaProvider.MasterSetViewSchema();
                    var schemMasterSetData = SchemaProvider.MasterSetDataSchema();
                    var schemMapping = SchemaProvider.MasterSetViewMappingSchema();

                    // pinfo is the first project information element, or null when the collector
                    // finds none. MapEntities later reads the view mapping entity stored on it.
                    var cftBaseBlk = new Autodesk.Revit.DB.FilteredElementCollector(doc).OfCategory(Autodesk.Revit.DB.BuiltInCategory.OST_ProjectInformation);
                    var pinfo = cftBaseBlk.ElementAtOrDefault(0);

                    var cft0 = new Autodesk.Revit.DB.FilteredElementCollector(doc);
                    cft0.OfClass(typeof(Autodesk.Revit.DB.Level));
                    Autodesk.Revit.DB.Level lowLevel = null;
                    // Keeps the level with the smallest elevation seen, starting from a threshold
                    // of 999, so only a level below that value can be picked. Every plan view
                    // created later is placed on this level.
                    double prevElev = 999;
                    foreach (Autodesk.Revit.DB.Level lev in cft0)
                    {
                        if (lev.Elevation < prevElev)
                        {
                            prevElev = lev.Elevation;
                            lowLevel = lev;
                        }
                    }

                    var cftAreaScheme = new Autodesk.Revit.DB.FilteredElementCollector(doc);
                    cftAreaScheme.OfClass(typeof(Autodesk.Revit.DB.AreaScheme));
                    // The first area scheme in collector order is used for every area plan. It is
                    // null when the document has no area scheme.
                    var gas = (Autodesk.Revit.DB.AreaScheme)cftAreaScheme.ElementAtOrDefault(0);


                    var cViewPlans = new Autodesk.Revit.DB.FilteredElementCollector(doc);
                    cViewPlans.OfClass(typeof(Autodesk.Revit.DB.ViewPlan));

                    // This collector is enumerated again for each created view, in
                    // ComputeRevitLinkVisibilityByOptionSet.
                    var cRevitLinkTypes = new Autodesk.Revit.DB.FilteredElementCollector(doc);
                    cRevitLinkTypes.OfClass(typeof(Autodesk.Revit.DB.RevitLinkType));

                    // All views of one run are made in this single transaction. If an exception
                    // skips Commit, disposing the transaction rolls back every view created so
                    // far.
                    using (var trans = new Autodesk.Revit.DB.Transaction(doc))
                    {
                        trans.Start("Create Solved Revit Link Views");

                        ProcessViewContext cs = new ProcessViewContext() { cViewPlans = cViewPlans, lowLevel = lowLevel, gas = gas,
                            schemMasterSetView = schemMasterSetView, schemMasterSetData = schemMasterSetData, cRevitLinkTypes = cRevitLinkTypes, pinfo = pinfo, schemMapping = schemMapping,
                            NumSelected = NumSelected, NumViewsCreated = NumViewsCreated };
                        ProcessView(cs);
                        NumSelected = cs.NumSelected; NumViewsCreated = cs.NumViewsCreated;

                        trans.Commit();
                    }

                    var td = new TaskDialog("Create Solved Revit Link Views");
                    // For example, five ticked views where two already exist give "3 of 5 selected
                    // Views Created".
                    td.MainInstruction = $"{NumViewsCreated} of {NumSelected} selected Views Created";
                    td.MainContent = "Note: Newly created View Display Settings (i.e., By Linked View) must be adjusted manually.";
                    td.MainIcon = TaskDialogIcon.TaskDialogIconInformation;
                    td.CommonButtons = TaskDialogCommonButtons.Ok;
                    td.Show();
                }
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(CreateSolvedRevitLinkViews)}", ex);
            }
        }
        /// <summary>
        /// Local option sets are processed before cloud ones. If the same source view and option
        /// set code come up twice, the first pass creates the view and later passes find it by
        /// name, so they only raise NumSelected.
        /// </summary>
        private void ProcessView(ProcessViewContext pvc)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(ProcessView)}");

            List<SolvedOptionSet> sost = new List<SolvedOptionSet>();
            sost.AddRange(v.SolvedOptionSetsFiltered.ToList());
            sost.AddRange(v.CloudSolvedOptionSetsFiltered.ToList());
            foreach (var optionset in sost)
            {
                foreach (var sourceFile in optionset.SolvedRevitFiles)
                {
                    foreach (var vg in sourceFile.ViewGroups)
                    {
                        foreach (var vm in vg.Views)
                        {
                            VerifyView(vm, optionset, sourceFile, vg, pvc);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Views that are not ticked are ignored completely. A ticked view always counts as
        /// selected, but it counts as created only when no view with the same type and target name
        /// exists and CreateView returns a view.
        /// </summary>
        private void VerifyView(Models.ViewModel vm, Models.SolvedOptionSet sost, SolvedRevitFile srf, Models.ViewGroup vg, ProcessViewContext pvc)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(VerifyView)}");

            if (vm.IsChecked == true)
            {
                pvc.NumSelected += 1;

                 Autodesk.Revit.DB.View vw = null;

                // A view counts as already created when it has the same view type and is named
                // "<source view name>-<option set code>". All views in the document are searched.
                var CollViews = new Autodesk.Revit.DB.FilteredElementCollector(doc).OfClass(typeof(Autodesk.Revit.DB.View)).Cast<Autodesk.Revit.DB.View>().Where(vpTmp => vpTmp.ViewType == vm.View.ViewType && vpTmp.Name == vm.View.Name + "-" + sost.OptionSet.Code).ToList();
                // When a matching view already exists, nothing is changed on it and the created
                // count stays the same.
                if (CollViews.Count < 1)
                {
                    // CreateView returns null for 3D views and other unlisted types, and for
                    // sections or elevations without a ticked counterpart. Returning here leaves
                    // the view counted as selected but not as created.
                    vw = CreateView(vm, vw, pvc, vg);
                    if (vw == null)
                        return;

                    // If the rename throws, the warning is logged and the view keeps the name
                    // Revit gave it, but it is still configured and counted.
                    try
                    {
                        vw.Name = vm.View.Name + "-" + sost.OptionSet.Code;
                    }
                    catch (Exception ex)
                    {

                        Logger.LogWarning(ex);
                    }

                    // Schedules, sections and elevations keep the settings they got from the copy
                    // or duplicate. Other types receive the project's option set view template
                    // when one is configured.
                    if (vm.View.ViewType != Autodesk.Revit.DB.ViewType.Schedule && vm.View.ViewType != Autodesk.Revit.DB.ViewType.Section && vm.View.ViewType != Autodesk.Revit.DB.ViewType.Elevation)
                    {
                        var elemId6 = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema());
                        if (elemId6 != null)
                        {
                            vw.ViewTemplateId = elemId6;
                        }
                    }

                    ConfigurePlanViewSettings(vw, vm);

                    var entSetMaster = EntityDao.EntityDaoFactory.CreateFromSchema(pvc.schemMasterSetView);
                    // Stores the numeric id of the source view on the new view, which links the
                    // copy back to its origin.
                    entSetMaster.Set("SourceViewId", vm.View.Id.Value);
                    var eleMaster = ElementDaoFactory.Create(vw);
                    eleMaster.SetEntity(entSetMaster);

                    // A second entity, of a different schema, goes on the same view. Its
                    // OptionSetCode field is the same one that
                    // ComputeRevitLinkVisibilityByOptionSet reads from link types.
                    var entSetData = EntityDao.EntityDaoFactory.CreateFromSchema(pvc.schemMasterSetData);
                    entSetData.Set("OptionSetCode", sost.OptionSet.Code);
                    entSetData.Set("SourceViewName", vm.View.Name);
                    eleMaster.SetEntity(entSetData);

                    HideOrUnHideLinks(pvc, sost, srf, vw);
                    MapEntities(pvc, vm, sost, vw);

                    pvc.NumViewsCreated += 1;
                }
            }

        }

        /// <summary>
        /// Reads the view mapping entity from the project information element. If the current
        /// schema gives no valid entity, the older schema is tried. The result is passed on either
        /// way, and ApplyViewParameterMappings does nothing when it is invalid.
        /// </summary>
        private void MapEntities(ProcessViewContext pvc, Models.ViewModel vm, Models.SolvedOptionSet sost, Autodesk.Revit.DB.View vw)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(MapEntities)}");

            var eleMapping = ElementDaoFactory.Create(pvc.pinfo);
            var entMapping = eleMapping.GetEntity(pvc.schemMapping);

            if (!entMapping.IsValid())
            {
                var schemMappingOld = SchemaProvider.MasterSetViewMappingSchema_Old();
                entMapping = eleMapping.GetEntity(schemMappingOld);
            }

            ApplyViewParameterMappings(entMapping, vm, sost, vw);


        }

        /// <summary>
        /// Every link type ends up in exactly one of the two lists. Non-matching link types are
        /// hidden in every new view, but matching ones are explicitly unhidden only in sections and
        /// elevations.
        /// </summary>
        private void HideOrUnHideLinks(ProcessViewContext pvc, Models.SolvedOptionSet sost, SolvedRevitFile srf, Autodesk.Revit.DB.View vw)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(HideOrUnHideLinks)}");

            List<Autodesk.Revit.DB.ElementId> HideLinks = new List<Autodesk.Revit.DB.ElementId>();
            List<Autodesk.Revit.DB.ElementId> UnHideLinks = new List<Autodesk.Revit.DB.ElementId>();

            ComputeRevitLinkVisibilityByOptionSet(pvc.cRevitLinkTypes, sost, srf, UnHideLinks, HideLinks);

            if (HideLinks.Count > 0) vw.HideElements(HideLinks);
            if (vw.ViewType == Autodesk.Revit.DB.ViewType.Section || vw.ViewType == Autodesk.Revit.DB.ViewType.Elevation) vw.UnhideElements(UnHideLinks);

        }

        /// <summary>
        /// The vw argument is overwritten in each handled case. For ThreeD and any unlisted type it
        /// comes back as passed in, which is null from VerifyView. Floor, ceiling and structural
        /// plans use the document's default view family type and sit on the lowest level; area
        /// plans use the first area scheme.
        /// </summary>
        private Autodesk.Revit.DB.View CreateView(GarbeRen.Revit.Models.ViewModel vm, Autodesk.Revit.DB.View vw, ProcessViewContext pvc, ViewGroup vg)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(CreateView)}");

            switch (vm.View.ViewType)
            {
                case Autodesk.Revit.DB.ViewType.FloorPlan:
                    vw = Autodesk.Revit.DB.ViewPlan.Create(doc, doc.GetDefaultElementTypeId(Autodesk.Revit.DB.ElementTypeGroup.ViewTypeFloorPlan), pvc.lowLevel.Id);
                    break;
                case Autodesk.Revit.DB.ViewType.AreaPlan:
                    vw = Autodesk.Revit.DB.ViewPlan.CreateAreaPlan(doc, pvc.gas.Id, pvc.lowLevel.Id);
                    break;
                case Autodesk.Revit.DB.ViewType.CeilingPlan:
                    vw = Autodesk.Revit.DB.ViewPlan.Create(doc, doc.GetDefaultElementTypeId(Autodesk.Revit.DB.ElementTypeGroup.ViewTypeCeilingPlan), pvc.lowLevel.Id);
                    break;
                case Autodesk.Revit.DB.ViewType.EngineeringPlan:
                    vw = Autodesk.Revit.DB.ViewPlan.Create(doc, doc.GetDefaultElementTypeId(Autodesk.Revit.DB.ElementTypeGroup.ViewTypeStructuralPlan), pvc.lowLevel.Id);
                    break;
                case Autodesk.Revit.DB.ViewType.Schedule:
                    List<Autodesk.Revit.DB.ElementId> eIDs = new List<Autodesk.Revit.DB.ElementId>();
                    eIDs.Add(vm.View.Id);
                    // The schedule is copied from the document that owns the source view, with an
                    // identity transform and no copy options. The first returned id is taken as
                    // the new schedule.
                    var col = Autodesk.Revit.DB.ElementTransformUtils.CopyElements(vm.View.Document, eIDs, doc, Autodesk.Revit.DB.Transform.Identity, null);
                    vw = (Autodesk.Revit.DB.View)doc.GetElement(col.ElementAtOrDefault(0));
                    Autodesk.Revit.DB.ViewSchedule vs = (Autodesk.Revit.DB.ViewSchedule)vw;
                    // Linked files are switched on only when the schedule definition reports that
                    // it can include them, so link elements appear in the schedule.
                    if (vs.Definition.CanIncludeLinkedFiles())
                        vs.Definition.IncludeLinkedFiles = true;
                    break;
                case Autodesk.Revit.DB.ViewType.Elevation:
                case Autodesk.Revit.DB.ViewType.Section:
                    // A section or elevation is duplicated from the ticked view with the same name
                    // in the dialog's matching group, not built from scratch. The duplicate's id
                    // is looked up in doc.
                    var vp = FindViewTemplate(vg, vm);
                    if (vp == null)
                        return null;

                    vw = (Autodesk.Revit.DB.View)doc.GetElement(vp.View.Duplicate(Autodesk.Revit.DB.ViewDuplicateOption.Duplicate));
                    break;
                case Autodesk.Revit.DB.ViewType.ThreeD:
                    break;
                default:
                    break;
            }

            return vw;

        }

        /// <summary>
        /// Group and view names are compared after ToLower, so "Sections" matches "SECTIONS". The
        /// first ticked view with a matching name in the first matching group is returned, and null
        /// is returned when none is found.
        /// </summary>
        private ViewModel FindViewTemplate(Models.ViewGroup vg, Models.ViewModel vm)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(FindViewTemplate)}");

            GarbeRen.Revit.Models.ViewModel vp2 = null;
            foreach (var vg2 in v.ViewGroups)
            {
                if (vg2.Name.ToLower() == vg.Name.ToLower())
                {
                    {
                        foreach (var vmTemplate in vg2.Views)
                        {
                            if (vmTemplate.View.Name.ToLower() == vm.View.Name.ToLower() && vmTemplate.IsChecked == true)
                            {
                                vp2 = vmTemplate;
                                return vp2;
                            }
                        }
                    }
                }
            }

            return null;
        }

        private void ComputeRevitLinkVisibilityByOptionSet(Autodesk.Revit.DB.FilteredElementCollector cRevitLinkTypes, Models.SolvedOptionSet sost, SolvedRevitFile srf, List<Autodesk.Revit.DB.ElementId> UnHideLinks, List<Autodesk.Revit.DB.ElementId> HideLinks)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(ComputeRevitLinkVisibilityByOptionSet)}");

            foreach (Autodesk.Revit.DB.RevitLinkType revitLinkType in cRevitLinkTypes)
            {
                // Link types without a valid MasterSetData entity keep an OptSet from the
                // parameterless constructor and are compared using its Code.
                GarbeRen.Common.Models.OptSet optset = new GarbeRen.Common.Models.OptSet();
                var ele = ElementDaoFactory.Create(revitLinkType);
                var ent = ele.GetEntity(SchemaProvider.MasterSetDataSchema());
                if (ent.IsValid())
                    optset = new GarbeRen.Common.Models.OptSet(ent.Get<string>("OptionSetCode"), "");

                // A link is unhidden only when its stored option set code equals the solved set's
                // code, ignoring case, and it also points to the same source file. For example,
                // code "a" matches set "A" only for the link of that file; every other link is
                // hidden.
                if (string.Equals(optset.Code, sost.OptionSet.Code, StringComparison.OrdinalIgnoreCase) &&
                    LinkMatchesSource(revitLinkType, srf))
                    UnHideLinks.Add(revitLinkType.Id);
                else
                {
                    HideLinks.Add(revitLinkType.Id);
                }
            }
        }

        /// <summary>
        /// Cloud files match on the link type name against NameOnly, ignoring case. Local files
        /// match when the link's absolute path, converted to a user-visible path, equals
        /// FileInfo.FullName, ignoring case. Any other combination, including a non-external link,
        /// gives false.
        /// </summary>
        private bool LinkMatchesSource(Autodesk.Revit.DB.RevitLinkType rlt, SolvedRevitFile srf)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(LinkMatchesSource)}");

            if (srf is SolvedRevitCloudFile cloudFile)
            {
                return string.Equals(rlt.Name, cloudFile.NameOnly, StringComparison.OrdinalIgnoreCase);
            }

            if (rlt.IsExternalFileReference())
            {
                if (srf is not SolvedRevitLocalFile localFile)
                    return false;

                var ext = rlt.GetExternalFileReference();
                if (ext == null)
                    return false;

                string UIPath = Autodesk.Revit.DB.ModelPathUtils.ConvertModelPathToUserVisiblePath(ext.GetAbsolutePath());
                return string.Equals(UIPath, localFile.FileInfo.FullName, StringComparison.OrdinalIgnoreCase);
            }

            return false;
        }

        /// <summary>
        /// Only the four plan types are changed. When the project has a scope box configured, it is
        /// applied through the view's volume of interest parameter. The source view's scale is
        /// copied, and a failure to set it is only logged.
        /// </summary>
        private void ConfigurePlanViewSettings(Autodesk.Revit.DB.View vw, Models.ViewModel vm)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(ConfigurePlanViewSettings)}");

            if (vw.ViewType == Autodesk.Revit.DB.ViewType.AreaPlan || vw.ViewType == Autodesk.Revit.DB.ViewType.FloorPlan || vw.ViewType == Autodesk.Revit.DB.ViewType.CeilingPlan || vw.ViewType == Autodesk.Revit.DB.ViewType.EngineeringPlan)
            {
                var elemId7 = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema());
                if (elemId7 != null) vw.get_Parameter(Autodesk.Revit.DB.BuiltInParameter.VIEWER_VOLUME_OF_INTEREST_CROP).Set(elemId7);
                try
                {
                    vw.Scale = vm.View.Scale;
                }
                catch (Exception ex)
                {

                    Logger.LogWarning(ex);
                }
            }
        }

        private void ApplyViewParameterMappings(GarbeRen.DataIsolation.Interfaces.IEntityDao entMapping, Models.ViewModel vm, Models.SolvedOptionSet sost, Autodesk.Revit.DB.View vw)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(ApplyViewParameterMappings)}");

            if (entMapping.IsValid())
            {
                // Each entry in ViewMaps describes one mapping: the kind of source, a filter on
                // the source view type, the source value, and the id of the target parameter on
                // the new view.
                foreach (var ent in entMapping.Get<IList<Autodesk.Revit.DB.ExtensibleStorage.Entity>>("ViewMaps"))
                {
                    int SourceValueType = ent.Get<int>("SourceValueType");
                    int SourceViewType = ent.Get<int>("SourceViewType");
                    string SourceValue = ent.Get<string>("SourceValue");
                    long TargetParameterId = SettingTools.GetFieldValueRelatedToElementId(EntityDao.EntityDaoFactory.CreateFromEntity(ent), "TargetParameterId");
                    string targetValueAsString = "";

                    targetValueAsString = GetSourceValueAsString(SourceValueType, SourceViewType, vm, SourceValue, sost);
                    // A null result means the mapping does not apply to this view or has no value,
                    // so the target parameter is left as it is.
                    if (targetValueAsString == null)
                        continue;

                    SetTargetParameter(vw, TargetParameterId, targetValueAsString);

                }
            }
        }

        private void SetTargetParameter(Autodesk.Revit.DB.View vw, long TargetParameterId, string SourceValueAsString)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(SetTargetParameter)}");

            // The stored id is cast to BuiltInParameter, so only built-in parameters of the new
            // view can be targets. A missing or read-only parameter is skipped.
            Autodesk.Revit.DB.Parameter parameter = vw.get_Parameter((Autodesk.Revit.DB.BuiltInParameter)TargetParameterId);
            if (parameter != null && !parameter.IsReadOnly)
            {
                switch (parameter.StorageType)
                {
                    case Autodesk.Revit.DB.StorageType.Double:
                        // The string is parsed with the current culture, the same culture
                        // GetSourceValueFromStorageType uses to format numbers, so 3.5 round-trips
                        // as "3.5" or "3,5" on the same machine. Text that cannot be parsed
                        // leaves the parameter unchanged.
                        if (double.TryParse(SourceValueAsString, out double dblValue))
                            parameter.Set(dblValue);
                        break;
                    case Autodesk.Revit.DB.StorageType.Integer:
                        // Text that is not a whole number leaves the parameter unchanged. Other
                        // storage types, such as ElementId, are never written.
                        if (int.TryParse(SourceValueAsString, out int intValue))
                            parameter.Set(intValue);
                        break;
                    case Autodesk.Revit.DB.StorageType.String:
                        parameter.Set(SourceValueAsString);
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Returns an empty string rather than null for a null parameter or a non-numeric, non-text
        /// storage type. That empty string is not skipped by ApplyViewParameterMappings, so a text
        /// target is set to empty. Doubles are Revit internal values formatted with the current
        /// culture.
        /// </summary>
        private string GetSourceValueFromStorageType(Autodesk.Revit.DB.Parameter SourceParam)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(GetSourceValueFromStorageType)}");

            string SourceValueAsString = string.Empty;
            if (SourceParam != null)
            {
                switch (SourceParam.StorageType)
                {
                    case Autodesk.Revit.DB.StorageType.Double:
                        SourceValueAsString = SourceParam.AsDouble().ToString();
                        break;
                    case Autodesk.Revit.DB.StorageType.Integer:
                        SourceValueAsString = SourceParam.AsInteger().ToString();
                        break;
                    case Autodesk.Revit.DB.StorageType.String:
                        SourceValueAsString = SourceParam.AsString();
                        break;
                    default:
                        break;
                }
            }

            return SourceValueAsString;

        }

        /// <summary>
        /// The source value selects a field of the option set: "1" gives the code, "2" the name,
        /// and "3" the description when it is not empty. Any other number returns null, so the
        /// mapping is skipped. Non-numeric text makes Convert.ToInt32 throw, and the exception
        /// reaches the catch in CreateSolvedRevitLinkViews.
        /// </summary>
        private string GetOptionSetText(string sourceValue, Models.SolvedOptionSet sost)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(GetOptionSetText)}");

            if (Convert.ToInt32(sourceValue) == 1) return sost.OptionSet.Code;
            else if (Convert.ToInt32(sourceValue) == 2) return sost.OptionSet.Name;
            else if (Convert.ToInt32(sourceValue) == 3 && !string.IsNullOrEmpty(sost.OptionSet.Description)) return sost.OptionSet.Description;

            return null;
        }

        /// <summary>
        /// SourceValueType chooses where the value comes from: 1 a built-in parameter of the source
        /// view, 2 option set text, 3 the literal SourceValue, and 4 the view type name, such as
        /// "FloorPlan". Other types, and a type 1 parameter the view lacks, give null.
        /// </summary>
        private string GetSourceValueAsString(int SourceValueType, int SourceViewType, Models.ViewModel vm, string SourceValue, Models.SolvedOptionSet sost)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViewsService)}.{nameof(GetSourceValueAsString)}");

            Autodesk.Revit.DB.Parameter SourceParam;
            if (SourceValueType == 1) // Built-in parameter of the source view
            {
                // SourceViewType 1 limits the mapping to views that are not sheets, 2 to sheets,
                // and any other value applies it to every view type.
                if (SourceViewType == 1 && vm.View.ViewType == Autodesk.Revit.DB.ViewType.DrawingSheet) return null;
                if (SourceViewType == 2 && vm.View.ViewType != Autodesk.Revit.DB.ViewType.DrawingSheet) return null;

                SourceParam = vm.View.get_Parameter((Autodesk.Revit.DB.BuiltInParameter)Convert.ToInt32(SourceValue));

                if (SourceParam != null)
                    return GetSourceValueFromStorageType(SourceParam);

            }
            else if (SourceValueType == 2) // OptionSet Value.
            {
                return GetOptionSetText(SourceValue, sost);
            }
            else if (SourceValueType == 3) //Value as string
            {
                return SourceValue;
            }
            else if (SourceValueType == 4) // ViewType
            {
                return vm.View.ViewType.ToString();
            }

            return null;

        }
    }
}
