/*
 * Creates copies of user-selected source views, one per solved option set, in the open Revit
 * document, and shows each copy only the Revit links that belong to that option set.
 * CreateSolvedRevitLinkViews checks that the document is set up and shows the selection dialog.
 * After the dialog is accepted, it gathers the shared lookups (lowest level, area scheme, views,
 * link types, storage schemas) into a ProcessViewContext and runs everything inside one
 * transaction. ProcessView walks option sets, files, groups and views. VerifyView builds each
 * missing view in this order: create, rename, template, plan settings, storage entities, link
 * visibility, parameter mapping. The dialog held in the field v must be set before ProcessView or
 * FindViewTemplate run, because both read the selection from it.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB.ExtensibleStorage;
using System.Windows;
using System.Linq;
using System.Collections.Generic;
using System;
using v = GarbeRen.Revit.Views;
using System.Windows.Interop;
using System.Windows.Media.Effects;
using GarbeRen.DataIsolation.EntityDao;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.Revit
{
    // Inside the namespace: the Revit UI assembly has a global namespace named m.
    using m = GarbeRen.Revit.Models;

    public class CreateSolvedRevitLinkViewsService
    {
        public Document doc;
        public UIApplication uiapp;
        public UIDocument uiDoc;
        /// <summary>
        /// The dialog instance is assigned in CreateSolvedRevitLinkViews. ProcessView reads the
        /// filtered option sets from it, and FindViewTemplate reads its view groups.
        /// </summary>
        public v.CreateSolvedRevitLinkViews v;

        public CreateSolvedRevitLinkViewsService(Document _doc, UIApplication _uiapp, UIDocument _uiDoc)
        {
            this.doc = _doc;
            this.uiapp = _uiapp;
            this.uiDoc = _uiDoc;
        }

        public void CreateSolvedRevitLinkViews()
        {
            string methodName = "CreateSolvedRevitLinkViews";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            try
            {

                // Check if GarbeRen is available
                dynamic availability = SettingTools.IsGarbeRenAvailable(doc);
                // The availability result is read as a two-slot array: slot 0 is a boolean flag,
                // and slot 1 is the message shown to the user when that flag is false.
                bool isAvailable = Convert.ToBoolean((object)availability[0]);
                if (!isAvailable)
                {
                    string message = Convert.ToString((object)availability[1]);
                    MessageBox.Show(message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                    return;
                }

                //Double-check
                string garbeRenXml = GarbeRenDefaults.GetGarbeRenXML(doc);
                // A null or empty XML path stops the command before the dialog opens, so nothing
                // is created in the document.
                if (string.IsNullOrEmpty(garbeRenXml))
                {
                    Logger.LogWarning("Unable to retrieve GarbeRen XML path. The document may not be properly configured for GarbeRen.");
                    MessageBox.Show("Unable to retrieve GarbeRen XML path. The document may not be properly configured for GarbeRen.",
                                    "GarbeRen",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Warning);
                    return;
                }

                var projectDir = GarbeRenDefaults.GetProjectDir(doc);

                v = new v.CreateSolvedRevitLinkViews(doc);
                // Setting the Revit main window as the WPF owner keeps the modal dialog attached
                // to Revit instead of floating as a separate top-level window.
                var helper = new System.Windows.Interop.WindowInteropHelper(v);
                helper.Owner = uiapp.MainWindowHandle;

                // ShowDialog returns a nullable bool; only an explicit true (accept) continues.
                // Cancel or close returns false or null and ends the command quietly.
                if (v.ShowDialog() == true)
                {
                    int numSelected = 0;
                    int numViewsCreated = 0;

                    // Get Entity Schemas
                    var schemMasterSetView = SchemaProvider.MasterSetViewSchema();
                    var schemMasterSetData = SchemaProvider.MasterSetDataSchema();
                    var schemMapping = SchemaProvider.MasterSetViewMappingSchema();

                    // Get Project Information
                    FilteredElementCollector cProjectInfo = new FilteredElementCollector(doc);
                    cProjectInfo.OfCategory(BuiltInCategory.OST_ProjectInformation);
                    // ElementAtOrDefault yields null when the document has no project information
                    // element. MapEntities later builds a data wrapper from this value.
                    Element pinfo = cProjectInfo.ElementAtOrDefault(0);

                    // Get lowest level
                    FilteredElementCollector cLevels = new FilteredElementCollector(doc);
                    cLevels.OfClass(typeof(Level));
                    Level lowLevel = null;
                    double lowElv = 999;
                    // Keeps the level with the smallest elevation seen so far. Every new plan view
                    // is placed on this level, because ViewPlan.Create requires a level id.
                    foreach (Level lvl in cLevels)
                    {
                        if (lvl.Elevation < lowElv)
                        {
                            lowElv = lvl.Elevation;
                            lowLevel = lvl;
                        }
                    }

                    // Get Gross area scheme
                    FilteredElementCollector cAreaScheme = new FilteredElementCollector(doc);
                    cAreaScheme.OfClass(typeof(AreaScheme));
                    // Takes the first area scheme the collector returns; area plans are created
                    // against this scheme.
                    AreaScheme gas = (AreaScheme)cAreaScheme.ElementAtOrDefault(0);

                    FilteredElementCollector cViewPlans = new FilteredElementCollector(doc);
                    cViewPlans.OfClass(typeof(Autodesk.Revit.DB.View));

                    FilteredElementCollector cRevitLinkTypes = new FilteredElementCollector(doc);
                    cRevitLinkTypes.OfClass(typeof(RevitLinkType));

                    // All view creation happens in this single transaction. If any exception
                    // escapes ProcessView, Commit is skipped and disposing the started transaction
                    // rolls back every view made so far. The outer catch then logs the exception.
                    using (Transaction t = new Transaction(doc, "Create Solved Revit Link Views"))
                    {
                        t.Start();

                        // The following brace block is an ordinary statement block, not an object
                        // initializer. The counters are copied into the context because VerifyView
                        // increments them there, and they are copied back out after ProcessView
                        // returns.
                        ProcessViewContext pvc = new ProcessViewContext(); 
                        {
                            pvc.cViewPlans = cViewPlans;
                            pvc.lowLevel = lowLevel;
                            pvc.gas = gas;
                            pvc.schemMasterSetView = schemMasterSetView;
                            pvc.schemMasterSetData = schemMasterSetData;
                            pvc.cRevitLinkTypes = cRevitLinkTypes;
                            pvc.pinfo = pinfo;
                            pvc.schemMapping = schemMapping;
                            pvc.NumSelected = numSelected;
                            pvc.NumViewsCreated = numViewsCreated;
                        };
                        ProcessView(pvc);
                        numSelected = pvc.NumSelected;
                        numViewsCreated = pvc.NumViewsCreated;

                        t.Commit();
                    }

                    TaskDialog td;
                    td = new TaskDialog("Create Solved Revit Link Views");
                    // Example: 5 checked views, of which 2 already existed, gives "3 of 5 selected
                    // Views Created". Skipped or failed views still count as selected.
                    td.MainInstruction = numViewsCreated + " of " + numSelected + " selected Views Created";
                    td.MainContent = "Note: Newly created View Display Settings (i.e., By Linked View) must be adjusted manually.";
                    td.MainIcon = TaskDialogIcon.TaskDialogIconInformation;
                    td.CommonButtons = TaskDialogCommonButtons.Ok;
                    td.Show();
                }
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {methodName}", ex);
            }
        }

        private void ProcessView(ProcessViewContext pvc)
        {
            string methodName = "ProcessView";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            List<m.SolvedOptionSet> lSOSTFiltered = new List<m.SolvedOptionSet>();
            // Local option sets come first, then cloud ones. Both come from the dialog's filtered
            // lists, so only option sets left after filtering are processed.
            lSOSTFiltered.AddRange(v.SolvedOptionSetsFiltered.ToList());
            lSOSTFiltered.AddRange(v.CloudSolvedOptionSetsFiltered.ToList());          

            // Every view model in every group of every solved file is visited. VerifyView decides
            // whether anything is created.
            foreach (m.SolvedOptionSet sost in lSOSTFiltered)
            {
                foreach (m.SolvedRevitFile srf in sost.SolvedRevitFiles)
                {
                    foreach (m.ViewGroup vg in srf.ViewGroups)
                    {
                        foreach (m.ViewModel vm in vg.Views)
                        {
                            VerifyView(vm, sost, srf, vg, pvc);
                        }
                    }
                }
            }
        }

        private void VerifyView(m.ViewModel vm, m.SolvedOptionSet sost, m.SolvedRevitFile srf, m.ViewGroup vg, ProcessViewContext pvc)
        {
            string methodName = "VerifyView";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            // Unchecked views are ignored entirely and do not count toward NumSelected.
            if (vm.IsChecked == true)
            {
                pvc.NumSelected += 1;

                // Check if view already exists
                Autodesk.Revit.DB.View vp;
                vp = null;

                // A view counts as existing when its type matches and its name equals the source
                // name plus "-" plus the option set code. For example, source "Level 1" with code
                // "A" matches "Level 1-A". If such a view exists, nothing is created and the view
                // is only counted as selected.
                List<Autodesk.Revit.DB.View> ListFiltered = pvc.cViewPlans.Select(vpTmp => (Autodesk.Revit.DB.View)vpTmp).Where(vpTmp => vpTmp.ViewType == vm.View.ViewType && vpTmp.Name == vm.View.Name + "-" + sost.OptionSet.Code).ToList();
                if (ListFiltered.Count < 1)
                {
                    // Create the Duplicate View
                    vp = CreateView(vm, vp, pvc, vg);
                    // CreateView returns null for 3D views, because the null passed in is returned
                    // unchanged. It also returns null for sections and elevations with no checked
                    // template. In those cases the view counts as selected but not created.
                    if (vp == null)
                        return;

                    // Renaming can throw, for example when Revit rejects a duplicate name. The
                    // failure is logged and the view keeps its default name, while setup
                    // continues.
                    try
                    {
                        vp.Name = vm.View.Name + "-" + sost.OptionSet.Code + "";
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }

                    // Apply View Template to View
                    if (vm.View.ViewType != ViewType.Schedule & vm.View.ViewType != ViewType.Section & vm.View.ViewType != ViewType.Elevation)
                    {
                        ElementId ei = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema());
                        if (ei != null)
                            vp.ViewTemplateId = ei;
                    }

                    // Configure Plan View Settings
                    ConfigurePlanViewSettings(vp, vm);

                    // Set Entity Data to new View Plan
                    var entMasterSetView = EntityDaoFactory.CreateFromSchema(pvc.schemMasterSetView);
                    // Stores the source view's id as a long so the copy can be traced back to the
                    // view it was made from.
                    entMasterSetView.Set<long>("SourceViewId", vm.View.Id.Value);
                    var sedView = ElementDaoFactory.Create(vp);
                    sedView.SetEntity(entMasterSetView);

                    var entMasterSetData = EntityDaoFactory.CreateFromSchema(pvc.schemMasterSetData);
                    entMasterSetData.Set<string>("OptionSetCode", sost.OptionSet.Code);
                    entMasterSetData.Set<string>("SourceViewName", vm.View.Name);
                    // Both entities are written to the same new view. The data entity records the
                    // option set code and the original view name next to the source id above.
                    sedView.SetEntity(entMasterSetData);

                    // Hide or Un-Hide Revit Links
                    HideOrUnHideLinks(pvc, sost, srf, vp);

                    // Map Options to Directives
                    MapEntities(pvc, vm, sost, vp);

                    // Reached only after every setup step has run without an escaping exception.
                    pvc.NumViewsCreated += 1;
                }
            }
        }

        private void MapEntities(ProcessViewContext pvc, m.ViewModel vm, m.SolvedOptionSet sost, Autodesk.Revit.DB.View vw)
        {
            string methodName = "MapEntities";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");


            // Mapping settings are stored on the project information element, so every created
            // view uses the same mapping rules.
            var pinfodao = ElementDaoFactory.Create(pvc.pinfo);
            var entMapping = pinfodao.GetEntity(pvc.schemMapping);

            // Backward compatibility
            if (!entMapping.IsValid())
            {
                var schemMapping2 = SchemaProvider.MasterSetViewMappingSchema_Old();
                entMapping = pinfodao.GetEntity(schemMapping2);
            }

            ApplyViewParameterMappings(entMapping, vm, sost, vw);
        }

        private void HideOrUnHideLinks(ProcessViewContext pvc, m.SolvedOptionSet sost, m.SolvedRevitFile srf, Autodesk.Revit.DB.View vw)
        {
            string methodName  = "HideOrUnHideLinks";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            List<ElementId> HideLinks = new List<ElementId>();
            List<ElementId> UnHideLinks = new List<ElementId>();

            // Every link type ends up in exactly one of the two lists, so each view gets a
            // complete visibility decision for all links.
            ComputeRevitLinkVisibilityByOptionSet(pvc.cRevitLinkTypes, sost, srf, UnHideLinks, HideLinks);

            // Hiding is applied to every view type. Explicit unhiding below is applied only to
            // sections and elevations, which are duplicates of existing views rather than newly
            // created plans.
            if (HideLinks.Count > 0)
                vw.HideElements(HideLinks);

            if (vw.ViewType == ViewType.Section | vw.ViewType == ViewType.Elevation)
                vw.UnhideElements(UnHideLinks);
        }

        /// <summary>
        /// Creates a new view of a given view model, view, and ProcessViewContext.
        /// </summary>
        private Autodesk.Revit.DB.View CreateView(m.ViewModel vm, Autodesk.Revit.DB.View vw, ProcessViewContext pvc, m.ViewGroup vg)
        {
            string methodName = "CreateView";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            // Plan types are created fresh from the document's default view family type on the
            // lowest level. Schedules are copied, and sections and elevations are duplicated from
            // a matching template. Any other view type leaves vw unchanged.
            switch (vm.View.ViewType)
            {
                case ViewType.FloorPlan:
                    vw = Autodesk.Revit.DB.ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), pvc.lowLevel.Id);
                    break;
                case ViewType.AreaPlan:
                    vw = Autodesk.Revit.DB.ViewPlan.CreateAreaPlan(doc, pvc.gas.Id, pvc.lowLevel.Id);
                    break;
                case ViewType.CeilingPlan:
                    vw = Autodesk.Revit.DB.ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeCeilingPlan), pvc.lowLevel.Id);
                    break;
                case ViewType.EngineeringPlan:
                    vw = Autodesk.Revit.DB.ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeStructuralPlan), pvc.lowLevel.Id);
                    break;
                case ViewType.Schedule:
                    // Duplicate Schedule View
                    var cse = new List<ElementId>();
                    cse.Add(vm.View.Id);
                    // The schedule is copied from the source view's own document into doc with an
                    // identity transform. The copy is the first id returned.
                    var copyId = ElementTransformUtils.CopyElements(vm.View.Document, cse, doc, Autodesk.Revit.DB.Transform.Identity, null);

                    vw = (Autodesk.Revit.DB.View)doc.GetElement(copyId.ElementAtOrDefault(0));
                    var vs = (ViewSchedule)vw;

                    // Enable Flags (When Applicable)
                    if (vs.Definition.CanIncludeLinkedFiles())
                        vs.Definition.IncludeLinkedFiles = true;

                    break;
                case ViewType.Elevation:
                case ViewType.Section:
                    // A section or elevation cannot be built from a level, so a checked view with
                    // the same group and view name must exist in the dialog to duplicate.
                    var template = FindViewTemplate(vg, vm);
                    if (template == null)
                        return null;

                    vw = (Autodesk.Revit.DB.View)doc.GetElement(template.View.Duplicate(ViewDuplicateOption.Duplicate)); // Duplicate View

                    break;
                case ViewType.ThreeD:
                    // Do nothing
                    break;
            }

            return vw;
        }

        /// <summary>
        /// Searches the dialog's groups for a group whose name matches vg, ignoring case. Inside
        /// that group it looks for a checked view whose name matches vm. The first hit is returned,
        /// and null is returned when there is none.
        /// </summary>
        private m.ViewModel FindViewTemplate(m.ViewGroup vg, m.ViewModel vm)
        {
            string methodName = "FindViewTemplate";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            // Find Matching Template View Model
            foreach(m.ViewGroup vgn in this.v.ViewGroups)
            {
                if(vgn.Name.ToLower() == vg.Name.ToLower())
                    foreach(m.ViewModel vmn in vgn.Views)
                        if(vmn.View.Name.ToLower() == vm.View.Name.ToLower() && vmn.IsChecked == true)
                        {
                            return vmn;
                        }
            }

            return null;
        }

        /// <summary>
        /// Compute the Visibility of RevitLink depending on OptionSet
        /// </summary>
        private void ComputeRevitLinkVisibilityByOptionSet(FilteredElementCollector cRevitLinkTypes, m.SolvedOptionSet sost, m.SolvedRevitFile srf, List<ElementId> UnHideLinks, List<ElementId> HideLinks)
        {
            string methodName = "ComputeRevitLinkVisibilityByOptionSet";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            // Each link type is read for an option set code. Link types without a valid data
            // entity keep a default-constructed OptSet and are compared with that value.
            foreach (Element e in cRevitLinkTypes)
            {
                RevitLinkType rlt = (RevitLinkType)e;
                OptSet optSet = new OptSet();
                var elemDao = ElementDaoFactory.Create(rlt);
                var entDataSchema = elemDao.GetEntity(SchemaProvider.MasterSetDataSchema());
                if (entDataSchema.IsValid())
                    optSet = new OptSet(entDataSchema.Get<string>("OptionSetCode"), "");
                
                // A link is shown only when two things hold: its code equals the option set's code
                // (ignoring case), and LinkMatchesSource confirms it comes from the same solved
                // file. Any other link is hidden.
                if (string.Equals(optSet.Code, sost.OptionSet.Code, StringComparison.OrdinalIgnoreCase) && LinkMatchesSource(rlt, srf))
                    // if this link matches the option in this solvedOptionSet and comes from the same original source file, toggle it visible
                    UnHideLinks.Add(rlt.Id);
                else
                {
                    HideLinks.Add(rlt.Id);
                }
            }
        }

        private bool LinkMatchesSource(RevitLinkType rlt, m.SolvedRevitFile srf)
        {
            string methodName = "LinkMatchesSource";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            // Cloud files are matched by comparing the link type name with the file's bare name,
            // ignoring case. No path check is possible for them.
            if (srf is m.SolvedRevitCloudFile cloudFile)
            {
                // basic compare by name
                return rlt.Name.Equals(cloudFile.NameOnly, StringComparison.OrdinalIgnoreCase);
            }

            if (rlt.IsExternalFileReference())
            {
                // local file ref -- if we don't know where we came from we must assume it is not the same file
                if (!(srf is m.SolvedRevitLocalFile localFile))
                {
                    return false;
                }

                // make sure its the same physical file
                var extRef = rlt.GetExternalFileReference();
                if (extRef == null)
                {
                    return false;
                }

                // Local files match when the link's absolute path, converted to a user-visible
                // path, equals the file's full path, ignoring case.
                var visSt = ModelPathUtils.ConvertModelPathToUserVisiblePath(extRef.GetAbsolutePath());
                return visSt.Equals(localFile.FileInfo.FullName, StringComparison.OrdinalIgnoreCase);
            }

            return false; // revit link but not an external file reference
        }



        private void ConfigurePlanViewSettings(Autodesk.Revit.DB.View vw, m.ViewModel vm)
        {
            string methodName = "ConfigurePlanViewSettings";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            // Only plan views get a scope box and a copied scale. Sections, elevations and
            // schedules are left as created.
            if (vw.ViewType == ViewType.AreaPlan | vw.ViewType == ViewType.CeilingPlan | vw.ViewType == ViewType.EngineeringPlan | vw.ViewType == ViewType.FloorPlan)
            {
                // Set ScopeBox - plans only
                ElementId ei = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema());
                if (ei != null)
                    vw.get_Parameter(BuiltInParameter.VIEWER_VOLUME_OF_INTEREST_CROP).Set(ei);

                // Set View Scale
                try
                { 
                    // Copying the scale can fail, for example on views whose scale cannot be set.
                    // The failure is logged so that the remaining setup still runs.
                    vw.Scale = vm.View.Scale;
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
        }

        private void ApplyViewParameterMappings(IEntityDao entMapping, m.ViewModel vm, m.SolvedOptionSet sost, Autodesk.Revit.DB.View vw)
        {
            string methodName = "ApplyViewParameterMappings";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            if (entMapping.IsValid())
            {
                // Each map entry names a source (kind, view filter, value) and a target parameter
                // id. Entries are applied in stored order, so a later entry with the same target
                // overwrites an earlier one.
                var entityMaps = entMapping.Get<IList<Entity>>("ViewMaps");
                foreach (var em in entityMaps)
                {
                    // Get Value Properties From Entity Data
                    int SourceValueType = em.Get<int>("SourceValueType");
                    int SourceViewType = em.Get<int>("SourceViewType");
                    string SourceValue = em.Get<string>("SourceValue");
                    long TargetParameterId = SettingTools.GetFieldValueRelatedToElementId(EntityDaoFactory.CreateFromEntity(em), "TargetParameterId");

                    // Get Value from Source as String
                    string SourceValueAsString = "";
                    SourceValueAsString = GetSourceValueAsString(SourceValueType, SourceViewType, vm, SourceValue, sost);

                    // If There is No String Value Then Continue With Next Item
                    if (SourceValueAsString == null) continue;

                    // Set Parameters on the Target Object
                    SetTargetParameter(vw, TargetParameterId, SourceValueAsString);
                }
            }
        }

        private void SetTargetParameter(Autodesk.Revit.DB.View vw, long TargetParameterId, string SourceValueAsString)
        {
            string methodName = "SetTargetParameter";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            // The stored target id is cast to BuiltInParameter, so only built-in view parameters
            // can be targets. If the view lacks the parameter, nothing is written.
            Parameter TargetParam = vw.get_Parameter((BuiltInParameter)TargetParameterId);
            if (TargetParam != null)
            {
                if (TargetParam.IsReadOnly == false)
                {
                    // Values are parsed to match the target's storage type. For example, "12.5"
                    // sets 12.5 on a double parameter, while "abc" is skipped silently on a number
                    // target. Element id targets are never written.
                    switch (TargetParam.StorageType)
                    {
                        case StorageType.Double:
                            if (double.TryParse(SourceValueAsString, out double dblValue))
                                TargetParam.Set(dblValue);
                            break;
                        case StorageType.Integer:
                            if (int.TryParse(SourceValueAsString, out int intValue))
                                TargetParam.Set(intValue);
                            break;
                        case StorageType.String:
                            TargetParam.Set(SourceValueAsString);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Returns the parameter's value as text by storage type. A null parameter or an unhandled
        /// storage type such as ElementId gives an empty string. A string parameter can give null
        /// if AsString returns null.
        /// </summary>
        private string GetSourceValueFromStorageType(Parameter SourceParam)
        {
            string methodName = "GetSourceValueFromStorageType";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            string SourceValueAsString = string.Empty;

            if (SourceParam != null)
            {
                switch (SourceParam.StorageType)
                {
                    case StorageType.Double:
                        SourceValueAsString = SourceParam.AsDouble().ToString();
                        break;
                    case StorageType.Integer:
                        SourceValueAsString = SourceParam.AsInteger().ToString();
                        break;
                    case StorageType.String:
                        SourceValueAsString = SourceParam.AsString();
                        break;
                }
            }

            return SourceValueAsString;

        }

        /// <summary>
        /// The source value selects a field of the option set: 1 gives the code, 2 the name, 3 the
        /// description (or null when it is empty). Any other number gives null. Text that is not a
        /// number makes Convert.ToInt32 throw, and that exception reaches the outer catch and rolls
        /// back the transaction.
        /// </summary>
        private string GetOptionSetText(string sourceValue, m.SolvedOptionSet sost)
        {
            string methodName = "GetOptionSetText";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            if (Convert.ToInt32(sourceValue) == 1)
                return sost.OptionSet.Code;
            else if (Convert.ToInt32(sourceValue) == 2)
                return sost.OptionSet.Name;
            else if (Convert.ToInt32(sourceValue) == 3)
            {
                if (!string.IsNullOrEmpty(sost.OptionSet.Description))
                    return sost.OptionSet.Description;
                else
                    return null;
            }
            else
                return null;
        }

        /// <summary>
        /// Returns null to mean "skip this mapping". The source kinds are: 1 reads a parameter from
        /// the source view, 2 reads option set text, 3 returns the stored text as-is, and 4 returns
        /// the source view type's enum name, such as "FloorPlan". Any other kind gives null.
        /// </summary>
        private string GetSourceValueAsString(int SourceValueType, int SourceViewType, m.ViewModel vm, string SourceValue, m.SolvedOptionSet sost)
        {
            string methodName = "GetSourceValueAsString";

            Logger.LogDebug($"{this.GetType().Name}.{methodName}");

            // ParameterDrived
            if (SourceValueType == 1)
            {
                // A view filter of 1 excludes sheets and 2 allows only sheets. Other filter values
                // apply no restriction.
                if (SourceViewType == 1 && vm.View.ViewType == ViewType.DrawingSheet)
                    return null;

                if (SourceViewType == 2 && !(vm.View.ViewType == ViewType.DrawingSheet))
                    return null;

                // For parameter-derived sources, the stored value holds a BuiltInParameter number
                // that is looked up on the source view. When the parameter is missing, the method
                // returns null.
                Parameter param = vm.View.get_Parameter((BuiltInParameter)Convert.ToInt32(SourceValue));

                if (param != null)
                {
                    return GetSourceValueFromStorageType(param);
                }
            }
            else if (SourceValueType == 2)
            {
                // Get OptionSet text
                return GetOptionSetText(SourceValue, sost);
            }
            else if (SourceValueType == 3)
            {
                // Static Text
                return SourceValue;
            }
            else if (SourceValueType == 4)
            {
                // ViewType
                return vm.View.ViewType.ToString();
            }

            return null;

        }
    }




}
