/*
 * Builds the option-set solve dialog from the project's GarbeRen XML settings and the document's
 * sheets. Once the user confirms, it saves their choices and hands the solve either to a dispatch
 * queue folder, as one note per option set, or to a local progress window.
 * PrepareSolveOptionSetsView loads option sets, project files and the user's last selections. It
 * also walks every sheet's placed views to collect those carrying master-set view data, then
 * builds filter lists and a sort/subsort sheet tree. FinalizeAndPrepareSolve works on the dialog
 * that method returned: the active tab decides which option sets are solved and where selections
 * are stored. SaveSolvedProjectXml separately writes a small XML beside a solved file.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DAOs;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Xml.Linq;

namespace GarbeRen.Revit
{
    public class SolveOptionSetsService
    {
        /// <summary>
        /// These values are compared with v.tabs.SelectedIndex. In GetSelectedOptSetsAndExportViews
        /// any index not listed as a case, including SourceViewsTabIndex, falls to the view-based
        /// default branch.
        /// </summary>
        private const int OptionSetsTabIndex = 0;
        private const int SourceViewsTabIndex = 1;
        private const int KeyMeasuresTabIndex = 2;
        private const int QualityControlTabIndex = 3;

        public SolveOptionSetsService()
        {
        
        }

        /// <summary>
        /// Fills a new dialog step by step and returns null, after telling the user, when the
        /// GarbeRen XML lists no project files, so callers must check for null before showing it.
        /// Option sets and settings are loaded before that check. Sheets are collected, their
        /// master-set views attached, and only then grouped, because grouping drops sheets without
        /// views.
        /// </summary>
        public static SolveOptionSets PrepareSolveOptionSetsView(Document doc, Autodesk.Revit.ApplicationServices.Application app)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(PrepareSolveOptionSetsView)}");
            string garberenfile = GarbeRenDefaults.GetGarbeRenXML(doc);
            String lspecfileUser = GarbeRenDefaults.GetLspecfileUser(garberenfile);
            DirectoryInfo ProjDir = GarbeRenDefaults.GetProjectDir(garberenfile);
            var v = new SolveOptionSets(doc);
            v.lspecFile = garberenfile;
            v.DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder");


            v.ProjectSettings = GarbeRenXml.GetProjectSettings(garberenfile);
            v.OptSets = GarbeRenXml.GetOptSets(garberenfile);
            v.OptGroups = GarbeRenXml.GetOptGroups(garberenfile);

            // Builds the grouped option-set tree from the flat list and v.OptSetGroups.
            // UsedOptSetsFilter below is drawn from this tree's OptSets.
            v.OptSetsGrouped.BuildOptSetTree(v.OptSets.ToList(), v.OptSetGroups.ToList(), false);
         
            // A second read of the option sets feeds the Key Measures tab. That tab later selects
            // from keyMeasuresOptSets, not OptSets, and restored user selections below are applied
            // only to OptSets.
            v.keyMeasuresOptSets = GarbeRenXml.GetOptSets(garberenfile);
            v.keyMeasuresOptSetsGrouped.BuildOptSetTree(v.keyMeasuresOptSets.ToList(), v.keyMeasuresOptSetGroups.ToList(), false);

            // Load files from GarbeRen xml file and add to the ProjectFiles collection
            var projFiles = GarbeRenXml.GetRevitProjectFiles(garberenfile);

            // If no files have been set in GarbeRen settings, stop here and tell user to configure GarbeRen
            if (projFiles.Count < 1)
            {
                MessageBox.Show("Please define Project Files in GarbeRen settings prior to solving Option Sets.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                return null;
            }

            // Update active status of files
            foreach (RevitProjectFile rpf in projFiles)
            {
                // Each file's status is refreshed against the project folder and the running
                // application before the collection is built, so the dialog shows current state.
                ProjectTools.UpdateRevitProjectFileStatus(rpf, ProjDir);
                ProjectTools.UpdateCentralFileOpenStatus(app, rpf);
            }

            v.ProjectFiles = new ObservableCollection<RevitProjectFile>(projFiles);
    
            // If there are known optset selections from last running build, update checkbox for those optsets (user)
            var userOptSetSels = GarbeRenXml.GetUserOptSetSels(lspecfileUser);
            foreach (OptSet ost in v.OptSets)
            {
                // Matching is case-sensitive (ignoreCase false): a saved code "A1" does not
                // reselect a set coded "a1". Any number of matches marks the set selected.
                var selSet = from ostTmp in userOptSetSels where String.Compare(ostTmp.Code, ost.Code, false) == 0 select ostTmp;
                if (selSet.Count() > 0)
                    ost.IsSelected = true;
            }
            // Try to restore last used solve settings
            v.ExportFBX = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetExportFBX");
            v.ExportIFC = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetExportIFC");
            v.ExportXray = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetExportXRAY");
            v.ExportPDF = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetExportPDF");
            v.Mirror = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetMirror");
            v.CloudModel = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetCloudModel");
            // The solve-routines setting is restored only when its checkbox is enabled; otherwise
            // ExecuteRoutines keeps whatever the dialog set on construction.
            if (v.cbSolveRoutines.IsEnabled) v.ExecuteRoutines = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetExecuteSolveRoutines");
            v.SolveOnServer = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetSolveOnServer");

            // Restore last used project file selections
            ApplyUserProjectFileSelections(v.ProjectFiles, lspecfileUser);

            var viewSheets = new List<ViewSheetModel>();
            // Collects every sheet in the document; each becomes a ViewSheetModel whose Views list
            // is filled by CollectSourceViews.
            var vsCollector = new FilteredElementCollector(doc);
            vsCollector.OfClass(typeof(ViewSheet));
            foreach (ViewSheet viewSheet in vsCollector)
            {
                var vsmTmp = new ViewSheetModel(viewSheet);
                viewSheets.Add(vsmTmp);
            }

            var sourceViews = new List<string>();
            var optSetCodes = new List<string>();
            // Fills sourceViews and optSetCodes in parallel, one entry per master-set view,
            // duplicates included. It also adds the views to each sheet model, which
            // BuildSheetSortGroups relies on.
            CollectSourceViews(doc, viewSheets, sourceViews, optSetCodes);
            // The helpers return ObservableCollection instances, so these "as" casts yield the
            // collections rather than null.
            v.SourceViewsFilter = GetFilteredSourceView(sourceViews) as ObservableCollection<ViewModel>;
            v.UsedOptSetsFilter = GetFilteredUsedOptSets(v.OptSetsGrouped.OptSets, optSetCodes) as ObservableCollection<OptSet>;

            v.SheetGroups = BuildSheetSortGroups(viewSheets) as ObservableCollection<SheetSortGroup>;
            // Called last, once the filters and sheet groups it works with are in place.
            v.UpdateFilteredUsedRefs();

            return v;
        }



        /// <summary>
        /// Order matters: close the view selector (resetting markers if it is still open), store
        /// file and solve settings, pick option sets for the active tab, store those selections,
        /// save open documents matching the chosen files, then dispatch. v must be a dialog from
        /// PrepareSolveOptionSetsView, since its tab, project files and flags are read here.
        /// </summary>
        public static void FinalizeAndPrepareSolve(SolveOptionSets v, Document doc, Autodesk.Revit.ApplicationServices.Application app, ExternalCommandData commandData)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(FinalizeAndPrepareSolve)}");
            String garberenfile = GarbeRenDefaults.GetGarbeRenXML(doc);
            WindowEvents.RaiseViewSelectorCloseWindow();
            // isOpen is checked after the close event is raised; markers are reset only if the
            // window reports it is still open.
            if (WindowEvents.isOpen)
                SolveTools.ResetViewMarkersFromViewSelector(doc);
            (var SelProjFiles, var filteredProjectGuids) = GetSelectedProjectFiles(v.ProjectFiles);
            String lspecfileUser = GarbeRenDefaults.GetLspecfileUser(garberenfile);
            // Stores the GUIDs of the checked files, in collection order;
            // ApplyUserProjectFileSelections reads them back next time.
            GarbeRenXml.SaveUserOptSetFileSels(lspecfileUser, filteredProjectGuids);

            // Save user settings into GarbeRen xml file
            GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetExportFBX", v.ExportFBX);
            GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetExportIFC", v.ExportIFC);
            GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetExportXRAY", v.ExportXray);
            GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetExportPDF", v.ExportPDF);
            GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetCloudModel", v.CloudModel);
            GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetMirror", v.Mirror);
            GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetExecuteSolveRoutines", v.ExecuteRoutines);
            GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetSolveOnServer", v.SolveOnServer);

            (var SelOptSets, var ExportViews) = GetSelectedOptSetsAndExportViews(v, garberenfile);
            // The option sets, source views and key measures tabs all store into the same user
            // selection list, while the QC tab keeps a separate one. Any other index stores
            // nothing.
            if ((v.tabs.SelectedIndex == OptionSetsTabIndex
                || v.tabs.SelectedIndex == SourceViewsTabIndex)
                || v.tabs.SelectedIndex == KeyMeasuresTabIndex)
            {
                GarbeRenXml.SaveUserOptSetSels(lspecfileUser, SelOptSets);
            }
            else if (v.tabs.SelectedIndex == QualityControlTabIndex)
            {
                GarbeRenXml.SaveUserQcOptSetSels(lspecfileUser, SelOptSets);
            }

            // Open documents matching the selected files are saved before dispatch, so the solve
            // works on what the user sees.
            SolveTools.SaveAnyOpenDocumentsMatchingSelectedProjectFiles(app, SelProjFiles, false);
            // Passes the GarbeRen XML path along, which DispatchSolve hands on as lspecfile.
            DispatchSolve(v, commandData, garberenfile, SelOptSets, SelProjFiles, ExportViews);
        }


        /// <summary>
        /// Chooses option sets by tab. On the option sets and key measures tabs they are the
        /// enabled, selected sets of that tab's list. On the QC tab they come from the QC view
        /// model, or stay empty if it is null. Otherwise they come from the selected views in the
        /// filtered sheet tree, and those views are also returned as export views. Example:
        /// selected views coded "A1" and "a1" give one option set and two export views.
        /// </summary>
        private static (List<OptSet> SelOptSets, List<ViewModel> exportViews) GetSelectedOptSetsAndExportViews(SolveOptionSets v, string lspecfile)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(GetSelectedOptSetsAndExportViews)}");
            // Build SelectedOptionSetGroup list
            List<OptSet> SelOptSets = new List<OptSet>();
            var exportViews = new List<ViewModel>();
            switch (v.tabs.SelectedIndex)
            {
                case OptionSetsTabIndex:
                    SelOptSets = v.OptSets.Where(ost => ost.IsEnabled && ost.IsSelected).ToList();
                    break;
                case KeyMeasuresTabIndex:
                    SelOptSets = v.keyMeasuresOptSets.Where(ost => ost.IsEnabled && ost.IsSelected).ToList();
                    break;
                case QualityControlTabIndex:
                    if (v.QCViewModel != null)
                        SelOptSets = v.QCViewModel.GetSelectedQcOptSets();
                    break;
                default:
                    // Flattens sort groups, subsort groups, sheets and views, keeping only views
                    // whose IsSelected is set.
                    var selViews = v.SheetGroupsFiltered.SelectMany(ssg => ssg.SheetSubsorts)
                                                         .SelectMany(sssg => sssg.Sheets, (sssg, vsm) => new { sssg, vsm }).
                                                          SelectMany(a => a.vsm.Views, (a, vm) => new { a, vm })
                                                          .Where(a => a.vm.IsSelected)
                                                          .Select(a => a.vm).ToList();
                    foreach (var vm in selViews)
                    {
                        // Case-insensitive, so each code adds at most one option set no matter how
                        // many views share it.
                        var selOst = from ostTmp in SelOptSets
                                     where ostTmp.Code.ToLower() == vm.OptSetCode.ToLower()
                                     select ostTmp;
                        if (selOst.Count() < 1)
                            SelOptSets.Add(GarbeRenXml.GetOptSet(lspecfile, new OptSet(vm.OptSetCode, ""), true));
                        // Every selected view is exported, including several views that share one
                        // option set.
                        exportViews.Add(vm);
                    }
                    break;
            }

            return (SelOptSets, exportViews);
        }


        /// <summary>
        /// Returns the checked files and their GUIDs as two lists in the same order; unchecked
        /// files appear in neither.
        /// </summary>
        private static (List<RevitProjectFile> SelProjFiles, List<string> selProjFileGuids) GetSelectedProjectFiles(IEnumerable<RevitProjectFile> projectFiles)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(GetSelectedProjectFiles)}");
            var selRPFs = new List<RevitProjectFile>();
            var selProjGuids = new List<string>();
            foreach (var rpf in projectFiles)
            {
                if (rpf.IsChecked)
                {
                    selRPFs.Add(rpf);
                    selProjGuids.Add(rpf.GUID);
                }
            }
            return (selRPFs, selProjGuids);
        }



        /// <summary>
        /// Does nothing, and shows nothing, unless at least one option set and one project file are
        /// selected. The QC tab picks the QC option-set category. With SolveOnServer set, notes are
        /// written to the queue folder under a wait cursor; otherwise the local progress window
        /// runs the solve.
        /// </summary>
        private static void DispatchSolve(SolveOptionSets v, ExternalCommandData commandData, string lspecfile,
                             List<OptSet> selOptSets, List<RevitProjectFile> selProjFiles,
                             List<ViewModel> exportViews)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(DispatchSolve)}");
            var isQcSolve = v.tabs.SelectedIndex == QualityControlTabIndex;
            var optionSetCategory = isQcSolve
                ? GarbeRenDefaults.OptionSetsQCCategory
                : GarbeRenDefaults.OptionSetsCategory;
            // PDF export is honoured only for QC solves and Xray only for other tabs. For example,
            // ExportPDF checked on the option sets tab gives exportPdf false, and on the QC tab
            // true.
            var exportPdf = isQcSolve && v.ExportPDF;
            var exportXray = !isQcSolve && v.ExportXray;

            if (selOptSets.Count > 0 && selProjFiles.Count > 0)
            {
                if (v.SolveOnServer)
                {
                    // ------------------------------------
                    // Create dispatch note for server
                    // ------------------------------------
                    try
                    {
                        using (new WaitCursor())
                        {
                            CreateAndSaveDispatchNote(v, lspecfile, selOptSets, selProjFiles, exportViews, isQcSolve, exportPdf);
                        }
                    }
                    catch (UnauthorizedAccessException ex)
                    {
                        // Only permission failures are caught and reported. Notes written for
                        // earlier option sets before the failure stay in the queue folder.
                        MessageBox.Show("Unable to write to the dispatch queue folder. Please check your permissions.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                        Logger.LogWarning(ex);
                    }
                }
                else
                {
                    // The local path gets the tab-adjusted Xray and PDF flags but the other export
                    // flags as set on the dialog.
                    ExtApp.thisApp.ShowSolveOptionSetsProgress(commandData.Application, lspecfile, selOptSets, selProjFiles, exportViews,
                        v.ExportFBX, v.ExportIFC, exportXray, v.Mirror, v.ExecuteRoutines, v.CloudModel, optionSetCategory, exportPdf);
                }
            }
        }


        /// <summary>
        /// Writes one note per option set, so three selected sets give three XML files. Each note
        /// gets a fresh GUID used both as JobId and in its file name, lists every selected project
        /// file, and carries only the export views whose code matches the set's code, ignoring
        /// case.
        /// </summary>
        private static void CreateAndSaveDispatchNote(SolveOptionSets v, string lspecfile, IEnumerable<OptSet> SelOptSets,
                             IEnumerable<RevitProjectFile> SelProjFiles, IEnumerable<ViewModel> exportViews,
                             bool isQcSolve, bool exportPdf)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(CreateAndSaveDispatchNote)}");
            foreach (var ost in SelOptSets)
            {
                string jobId = Guid.NewGuid().ToString();
                // Gives a path like DispatchQueue + "\garberen.dispatch.note.<guid>.xml". The
                // queue folder comes from the DispatchQueueFolder app setting read when the dialog
                // was prepared.
                string dispatchNoteFile = v.DispatchQueue + "\\garberen.dispatch.note." + jobId + ".xml";
                DispatchNoteDao dispatchNoteDao = DispatchNoteDaoFactory.Create(dispatchNoteFile, null);

                var dispatchNote = new DispatchNoteDto();
                dispatchNote.IsRevitJob = true;
                dispatchNote.Source = Enums.JobSource.GarbeRen;
                dispatchNote.JobId = jobId;
                dispatchNote.JobName = ost.Code;
                dispatchNote.JobType = isQcSolve ? Enums.JobType.QcMasterSet : Enums.JobType.MasterSet;
                // Converts between two enums by name: v.JobPriority's name must exist in
                // Enums.JobPriority, or Enum.Parse throws ArgumentException.
                dispatchNote.JobPriority = (Enums.JobPriority)Enum.Parse(typeof(Enums.JobPriority), v.JobPriority.ToString());
                dispatchNote.ExportFBX = v.ExportFBX;
                dispatchNote.ExportIFC = v.ExportIFC;
                // In the note, Xray export and the cloud model flag are both forced off for QC
                // solves.
                dispatchNote.ExportXray = !isQcSolve && v.ExportXray;
                dispatchNote.CloudModel = !isQcSolve && v.CloudModel;
                dispatchNote.MirrorPlan = v.Mirror;
                dispatchNote.ExecuteRoutines = v.ExecuteRoutines;
                dispatchNote.ExportPDF = exportPdf;
                dispatchNote.GarbeRenFile = new FileInfo(lspecfile);
                dispatchNote.CreatedBy = Environment.UserName;
                // Each project file is copied into a DTO with its file names, rule, solve order
                // and cloud identifiers.
                dispatchNote.ProjectFiles = SelProjFiles.Select(rpf => new RevitProjectFileDto
                {
                    FileName = rpf.FileName,
                    SolvedFileName = rpf.SolvedFileName,
                    Rule = rpf.Rule,
                    SolveOrder = rpf.SolveOrder,
                    ProjectId = rpf.ProjectId,
                    FolderId = rpf.FolderId,
                    IsCloudModel = rpf.IsCloudModel,
                    RevitProjectGuid = rpf.RevitProjectGuid,
                    RevitModelGuid = rpf.RevitModelGuid
                }).ToList();
                dispatchNote.ExportViews = exportViews.Where(vmTmp => vmTmp.OptSetCode.ToLower() == ost.Code.ToLower())
                                                      .Select(vmTmp => new ExportViewDto { SourceViewName = vmTmp.SourceViewName })
                                                      .ToList();

                // The DAO builds the note XML and then saves it, to the path it was created with.
                XDocument dispatchNoteXml = dispatchNoteDao.CreateDispatchNote(dispatchNote);
                dispatchNoteDao.SaveDispatchNote(dispatchNoteXml);
            }
        }
    
    
        /// <summary>
        /// For each saved GUID the first project file matching it, ignoring case, is checked, but
        /// only if that file is enabled. Saved GUIDs with no matching file are ignored.
        /// </summary>
        private static void ApplyUserProjectFileSelections(IEnumerable<RevitProjectFile> ProjectFiles, string lspecfileUser)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(ApplyUserProjectFileSelections)}");
            foreach (string pf in GarbeRenXml.GetUserOptSetFileSels(lspecfileUser))
            {
                var selPFiles = from rpfTmp in ProjectFiles where rpfTmp.GUID.ToLower() == pf.ToLower() select rpfTmp;
                if (selPFiles.Count() > 0)
                {
                    var selPFile = selPFiles.ElementAtOrDefault(0);
                    if (selPFile.IsEnabled)
                        selPFile.IsChecked = true;
                }
            }
        }

        /// <summary>
        /// For every view placed on a sheet, reads the current master-set view schema entity and
        /// falls back to the old schema. Views with neither are skipped. Option data from the data
        /// schema sets each ViewModel's code and source view name, which are appended to the two
        /// output lists. Sheets that gained views get their sort properties set and views ordered
        /// by option-set code, then source view name.
        /// </summary>
        private static void CollectSourceViews(Document doc, List<ViewSheetModel> masterSetSheets, List<string> sourceViews, List<string> optSetCodes)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(CollectSourceViews)}");
            foreach (var viewSheetModel in masterSetSheets)
            {
                ISet<ElementId> placedIds = viewSheetModel.ViewSheet.GetAllPlacedViews();
                foreach (ElementId elementId in placedIds)
                {
                    Element element = doc.GetElement(elementId);
                    IElementDao eDao = ElementDaoFactory.Create(element);
                    IEntityDao entity = eDao.GetEntity(SchemaProvider.MasterSetViewSchema());
                    if (!entity.IsValid())
                        entity = eDao.GetEntity(SchemaProvider.MasterSetViewSchema_Old());
                    IEntityDao optDataEntity = eDao.GetEntity(SchemaProvider.MasterSetDataSchema());
                    if (!entity.IsValid())
                        continue;

                    // Placed views returned by the sheet are views, so the cast holds for elements
                    // reaching here.
                    var viewModel = new ViewModel((View)element);
                    viewModel.ParentSheet = viewSheetModel.ViewSheet;
                    SheetTools.SetViewModelOptionFields(viewModel, optDataEntity);
                    sourceViews.Add(viewModel.SourceViewName);
                    optSetCodes.Add(viewModel.OptSetCode);
                    viewSheetModel.Views.Add(viewModel);
                }
                if (viewSheetModel.Views.Count > 0)
                {
                    SheetTools.SetSheetSortProperties(viewSheetModel);
                    viewSheetModel.Views = new ObservableCollection<ViewModel>(viewSheetModel.Views.OrderBy(vmTmp => vmTmp.OptSetCode)
                                                                                              .ThenBy(vmTmp => vmTmp.SourceViewName).ToList());
                }
            }
        }

        /// <summary>
        /// For each distinct code, every option set with exactly that code (ordinal,
        /// case-sensitive) is copied into a new selected OptSet sharing the original's OptSels.
        /// Codes with no matching set are dropped, and the result is sorted by code.
        /// </summary>
        private static IEnumerable<OptSet> GetFilteredUsedOptSets(IEnumerable<OptSet> optSets, IEnumerable<string> optSetCodes)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(GetFilteredUsedOptSets)}");
            var optSetCodesList = optSetCodes.Distinct().ToList();
            var usedOptSets = new List<OptSet>();
            foreach (var code in optSetCodesList)
            {
                foreach (var ostChkd in optSets)
                {
                    if (string.Compare(code, ostChkd.Code, StringComparison.Ordinal) == 0)
                    {
                        var ost = new OptSet(ostChkd.Code, ostChkd.Name);
                        ost.OptSels = ostChkd.OptSels;
                        ost.IsSelected = true;
                        usedOptSets.Add(ost);
                    }
                }
            }
            return new ObservableCollection<OptSet>(usedOptSets.OrderBy(ostTmp => ostTmp.Code));
        }

        /// <summary>
        /// Makes one checked ViewModel per distinct source view name, sorted by name, for use as a
        /// filter list.
        /// </summary>
        private static IEnumerable<ViewModel> GetFilteredSourceView(IEnumerable<string> sourceViews)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(GetFilteredSourceView)}");
            var sourceViewsList = sourceViews.Distinct().ToList();
            var usedSourceOptSets = new List<ViewModel>();
            foreach (var code in sourceViewsList)
            {
                var vm = new ViewModel();
                vm.SourceViewName = code;
                vm.IsChecked = true;
                usedSourceOptSets.Add(vm);
            }
            return new ObservableCollection<ViewModel>(usedSourceOptSets.OrderBy(vmTmp => vmTmp.SourceViewName));
        }

        /// <summary>
        /// Sheets are ordered by title, then grouped by SheetSort and within that by SheetSubsort,
        /// with group names sorted. Grouping keeps the title order inside each subsort. Sheets with
        /// no views are left out, and empty subsort or sort groups are dropped. Groups start
        /// collapsed, and each kept sheet records its subsort group.
        /// </summary>
        private static IEnumerable<SheetSortGroup> BuildSheetSortGroups(IEnumerable<ViewSheetModel> viewSheets)
        
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(BuildSheetSortGroups)}");
            var tmpGroups = new ObservableCollection<SheetSortGroup>();
            var SheetSorts = viewSheets.OrderBy(s => s.ViewSheetTitle)
                                       .GroupBy(svm => svm.SheetSort, (GroupName, a) => new { GroupName, SheetSortViews = a })
                                       .OrderBy(a => a.GroupName);

            foreach (var ssort in SheetSorts)
            {
                var tmp = new SheetSortGroup(ssort.GroupName);
                var SheetSubSorts = ssort.SheetSortViews.GroupBy(svm => svm.SheetSubsort,
                                                      (GroupName, a) => new { GroupName, SheetSubsortViews = a })
                                                        .OrderBy(a => a.GroupName);
                foreach (var sssort in SheetSubSorts)
                {
                    var ssTmp = new SheetSubsortGroup(sssort.GroupName);
                    foreach (var sheetModel in sssort.SheetSubsortViews)
                    {
                        if (sheetModel.Views.Count > 0)
                        {
                            ssTmp.Sheets.Add(sheetModel);
                            sheetModel.SheetSubsortGroup = ssTmp;
                        }
                    }
                    if (ssTmp.Sheets.Count > 0)
                    {
                        ssTmp.IsExpanded = false;
                        tmp.SheetSubsorts.Add(ssTmp);
                    }
                }
                if (tmp.SheetSubsorts.Count > 0)
                {
                    tmp.IsExpanded = false;
                    tmpGroups.Add(tmp);
                }
            }
            return tmpGroups;
        }



        /// <summary>
        /// Writes an XML beside the solved file with the same base name. For example "Tower.rvt"
        /// produces "Tower.xml" in that folder, holding a SolvedProject element with RevitFileName
        /// "Tower" and the project file name. Any exception is logged as a warning and not
        /// rethrown.
        /// </summary>
        public static void SaveSolvedProjectXml(FileInfo slvFile, RevitProjectFile rpf)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(SaveSolvedProjectXml)}");
            try
            {
                XDocument solvedProjXml = new XDocument(new XDeclaration("1.0", null, null));
                XElement solvedProjElem = new XElement("SolvedProject");
                solvedProjElem.Add(new XAttribute("RevitFileName", Path.GetFileNameWithoutExtension(slvFile.FullName)));
                solvedProjElem.Add(new XAttribute("ProjectFileName", rpf.FileName));
                solvedProjXml.Add(solvedProjElem);
                solvedProjXml.Save(Path.Combine(slvFile.DirectoryName, Path.GetFileNameWithoutExtension(slvFile.FullName) + ".xml"));
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }
    }
}
