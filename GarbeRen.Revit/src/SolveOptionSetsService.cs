/*
 * Builds the state for the option-set solve dialog from the project's GarbeRen XML, the per-user
 * settings file and the sheets in the Revit document. When the user confirms, it saves their
 * choices back to the user file and starts a solve. A solve either writes one dispatch note per
 * selected option set into a queue folder or starts a local solve with a progress window.
 * PrepareSolveOptionSetsView creates the SolveOptionSets object that FinalizeAndPrepareSolve later
 * reads, and that object and the XML files are the only state the two share. Source views come
 * from views placed on sheets that carry a master-set view entity, and they feed the filter lists
 * and a two-level sheet grouping. SaveSolvedProjectXml writes a small XML description beside a
 * solved model.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Xml.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Enums;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;

using static GarbeRen.Revit.Tools;
using Application = Autodesk.Revit.ApplicationServices.Application;

namespace GarbeRen.Revit;

/// <summary>
/// This class handles business for the SolveOptionSets surface.
/// </summary>
public class SolveOptionSetsService
{
    /// <summary>
    /// Every member is static, so an instance holds no state.
    /// </summary>
    public SolveOptionSetsService()
    {
    }

    /// <summary>
    /// Builds the solve dialog from the garberen XML, the user file and the sheets in doc. Returns
    /// null after a message when no project files are defined, so callers must check for null
    /// before showing the dialog.
    /// </summary>
    public static SolveOptionSets PrepareSolveOptionSetsView(Document doc, Application app)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(PrepareSolveOptionSetsView)}");

        // The user file and the project directory are both derived from this spec path, so it has
        // to be resolved first.
        var lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
        var lspecfileUser = GarbeRenDefaults.GetLspecfileUser(lspecFile);
        DirectoryInfo prjDir = GarbeRenDefaults.GetProjectDir(lspecFile);

        var v = new SolveOptionSets(doc)
        {
            lspecFile = lspecFile,
            DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder"),
            ProjectSettings = GarbeRenXml.GetProjectSettings(lspecFile),
            OptSets = GarbeRenXml.GetOptSets(lspecFile),
            OptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true),
            keyMeasuresOptSets = GarbeRenXml.GetOptSets(lspecFile)
        };

        // The trees are built from the lists set in the initializer above, so this step must come
        // after the object is constructed.
        v.OptSetsGrouped.BuildOptSetTree(v.OptSets.ToList(), v.OptSetGroups.ToList(), false);
        v.keyMeasuresOptSetsGrouped.BuildOptSetTree(v.keyMeasuresOptSets.ToList(), v.keyMeasuresOptSetGroups.ToList(), false);

        // Fill Revit Project File list with updated file info
        var lspecRevitProjectFiles = GarbeRenXml.GetRevitProjectFiles(lspecFile);
        // File status and central-file open status are refreshed before the emptiness check, and
        // an empty list simply skips the loop.
        foreach (var rpf in lspecRevitProjectFiles)
        {
            ProjectTools.UpdateRevitProjectFileStatus(rpf, prjDir);
            ProjectTools.UpdateCentralFileOpenStatus(app, rpf);
        }

        // if no project files are found, prompt user to define project files in lspec settings prior to proceeding
        if (lspecRevitProjectFiles.Count < 1)
        {
            MessageBox.Show("Please define Project Files in GarbeRen settings prior to solving Option Sets.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
            // The partly filled dialog object is discarded here, which is why callers get null
            // rather than an empty dialog.
            return null;
        }

        // Load project files into project files selection tab.
        v.ProjectFiles = new ObservableCollection<RevitProjectFile>(lspecRevitProjectFiles);

        // Fill previously selected option sets.        
        var previouslySelectedOptSets = GarbeRenXml.GetUserOptSetSels(lspecfileUser);
        // Previous selections are matched by exact, case-sensitive code, so a saved "A1" reselects
        // "A1" but not "a1". The project-file and export-view matching in this class lowercases
        // both sides instead.
        foreach (var ost in v.OptSets)
        {
            var found = previouslySelectedOptSets.Where(ostTmp => string.Compare(ostTmp.Code, ost.Code, ignoreCase: false) == 0);
            if (found.Count() > 0)
                ost.IsSelected = true;
        }

        // Solve settings
        v.ExportFBX = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetExportFBX");
        v.ExportIFC = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetExportIFC");
        v.ExportXray = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetExportXRAY");
        v.ExportPDF = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetExportPDF");
        v.Mirror = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetMirror");
        v.CloudModel = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetCloudModel");
        // Execute-routines is restored only when its checkbox is enabled, otherwise the dialog
        // keeps its own default.
        if (v.cbSolveRoutines.IsEnabled)
            v.ExecuteRoutines = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetExecuteSolveRoutines");

        v.SolveOnServer = GarbeRenXml.GetUserSolveSetting(lspecfileUser, "OptSetSolveOnServer");

        // Selected project files
        ApplyUserProjectFileSelections(v.ProjectFiles, lspecfileUser);

        // Source views
        var viewSheets = new List<ViewSheetModel>();
        // Every sheet in the document is wrapped, including sheets with no source views, and
        // BuildSheetSortGroups drops those later.
        var sheets = new FilteredElementCollector(doc);
        sheets.OfClass(typeof(ViewSheet));
        foreach (var sheet in sheets)
        {
            var vs = (ViewSheet)sheet;
            var z = new ViewSheetModel(vs);
            viewSheets.Add(z);
        }

        var sourceViews = new List<string>();
        var optSetCodes = new List<string>();
        // Fills sourceViews, optSetCodes and each sheet model's Views as side effects, with one
        // entry per placed view, so duplicates are possible. The filter builders below remove
        // them, and their results are ObservableCollections, which is why the casts that follow
        // succeed.
        CollectSourceViews(doc, viewSheets, sourceViews, optSetCodes);

        // Used source views filter
        v.SourceViewsFilter = (ObservableCollection<ViewModel>)GetFilteredSourceView(sourceViews);
        // Used option sets filter
        v.UsedOptSetsFilter = (ObservableCollection<OptSet>)GetFilteredUsedOptSets(v.OptSetsGrouped.OptSets, optSetCodes);

        // Sheets grouping
        v.SheetGroups = (ObservableCollection<SheetSortGroup>)BuildSheetSortGroups(viewSheets);
        // Initialize FilteredUsedRefs to reflect the current filter state
        v.UpdateFilteredUsedRefs();

        return v;
    }

    /// <summary>
    /// Closes the view selector, reads the checked project files, saves all user solve settings,
    /// saves option-set selections for the active tab, saves matching open documents and then
    /// dispatches. The settings are saved even when dispatch later does nothing because no sets or
    /// files are selected.
    /// </summary>
    public static void FinalizeAndPrepareSolve(SolveOptionSets v, Document doc, Application app, ExternalCommandData commandData)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(FinalizeAndPrepareSolve)}");

        var lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

        // close option selector if open
        WindowEvents.RaiseViewSelectorCloseWindow();
        // View markers are reset only when isOpen is still true after the close event has been
        // raised.
        if (WindowEvents.isOpen)
            SolveTools.ResetViewMarkersFromViewSelector(doc);

        // Process project file selections
        var (selectedProjectFiles, selectedProjectFileGuids) = GetSelectedProjectFiles(v.ProjectFiles);

        // Save configs
        var lspecfileUser = GarbeRenDefaults.GetLspecfileUser(lspecFile);
        // These GUIDs are what ApplyUserProjectFileSelections reads back the next time the dialog
        // is prepared.
        GarbeRenXml.SaveUserOptSetFileSels(lspecfileUser, selectedProjectFileGuids);
        GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetExportFBX", v.ExportFBX);
        GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetExportIFC", v.ExportIFC);
        GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetExportXRAY", v.ExportXray);
        GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetExportPDF", v.ExportPDF);
        GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetCloudModel", v.CloudModel);
        GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetMirror", v.Mirror);
        GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetExecuteSolveRoutines", v.ExecuteRoutines);
        GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "OptSetSolveOnServer", v.SolveOnServer);

        // Get Selected option sets & source views            
        var (selOptSets, exportViews) = GetSelectedOptSetsAndExportViews(v, lspecFile);

        // Save user's option set selections.
        if (v.tabs.SelectedIndex == (int)SolveDialogTabIndex.Standard || v.tabs.SelectedIndex == (int)SolveDialogTabIndex.Additional ||
            v.tabs.SelectedIndex == (int)SolveDialogTabIndex.KeyMeasures)
            GarbeRenXml.SaveUserOptSetSels(lspecfileUser, selOptSets);
        // On the Additional tab the sets derived from selected views are saved as standard
        // selections, and QC goes to a separate store. A tab index matching none of these saves
        // nothing.
        if (v.tabs.SelectedIndex == (int)SolveDialogTabIndex.QC)        
            GarbeRenXml.SaveUserQcOptSetSels(lspecfileUser, selOptSets);

        // Open documents for the selected files are saved before dispatch, so a solve does not
        // start while their edits exist only in memory.
        SolveTools.SaveAnyOpenDocumentsMatchingSelectedProjectFiles(app, selectedProjectFiles);

        // Distpatch Solve
        DispatchSolve(v, commandData, lspecFile, selOptSets, selectedProjectFiles, exportViews);
    }

    /// <summary>
    /// Out of the selct option sets and export views, which is active/visible.
    /// </summary>
    /// <param name="v"></param>
    /// <returns></returns>
    private static (List<OptSet> SelOptSets, List<ViewModel> ViewModels) GetSelectedOptSetsAndExportViews(SolveOptionSets v, string lspecfile)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(GetSelectedOptSetsAndExportViews)}");

        // Both lists start empty, so exportViews stays empty for the Standard, Key Measures and QC
        // tabs, and a QC tab without a QC view model yields no sets.
        List<OptSet> selOptSets = [];
        List<ViewModel> exportViews = [];
        // Option Sets selection
        if (v.tabs.SelectedIndex == (int)SolveDialogTabIndex.Standard)
            selOptSets = v.OptSets.Where(ost => ost.IsEnabled && ost.IsSelected).ToList();
        else if (v.tabs.SelectedIndex == (int)SolveDialogTabIndex.KeyMeasures)
            selOptSets = v.keyMeasuresOptSets.Where(ost => ost.IsEnabled && ost.IsSelected).ToList();
        else if (v.tabs.SelectedIndex == (int)SolveDialogTabIndex.QC)
        {
            if (v.QCViewModel != null)
                selOptSets = v.QCViewModel.GetSelectedQcOptSets();
        }
        else
        {
            // Flattens sort group, then subsort, then sheet, then view, and keeps only selected
            // views from the filtered grouping.
            exportViews = v.SheetGroupsFiltered.SelectMany(ssg => ssg.SheetSubsorts, (ssg, sssg) => new { ssg, sssg })
                .SelectMany(a => a.sssg.Sheets, (a, vsm) => new { a, vsm })
                .SelectMany(a => a.vsm.Views, (a, vm) => new { a, vm })
                .Where(a => a.vm.IsSelected).Select(a => a.vm).ToList();
            // Each selected view adds its option set once, comparing lowercased codes, so views
            // coded "A1" and "a1" produce a single entry. The set is looked up from the spec using
            // a placeholder OptSet carrying only the code.
            foreach (var vmTmp in exportViews)
            {
                // If an OptSet selection does not exist then make it!
                var optSets = selOptSets.Where(ost => string.Compare(vmTmp.OptSetCode.ToLower(), ost.Code.ToLower(), ignoreCase: false) == 0);
                if (optSets.Count() < 1)
                {
                    selOptSets.Add(GarbeRenXml.GetOptSet(lspecfile, new OptSet(vmTmp.OptSetCode, ""), includeUnavailable: true));
                }
            }
        }

        return (selOptSets, exportViews);
    }

    /// <summary>
    /// Filter list for project files to solve selected.
    /// </summary>
    /// <param name="projectFiles"></param>
    private static (List<RevitProjectFile> selectedProjectFiles, List<string> selectedProjectFileGuids) GetSelectedProjectFiles(IEnumerable<RevitProjectFile> projectFiles)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(GetSelectedProjectFiles)}");

        // Both lists are filled in the same order, so the index of a file matches the index of its
        // GUID.
        var selectedProjectFiles = new List<RevitProjectFile>();
        var selectedProjectFileGuids = new List<string>();

        foreach (var rpf in projectFiles)
        {
            if (rpf.IsChecked)
            {
                selectedProjectFiles.Add(rpf);
                selectedProjectFileGuids.Add(rpf.GUID);
            }
        }

        return (selectedProjectFiles, selectedProjectFileGuids);
    }

    private static void DispatchSolve(SolveOptionSets v, ExternalCommandData commandData, string lspecfile, List<OptSet> selOptSets, List<RevitProjectFile> selProjFiles, List<ViewModel> exportViews)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(DispatchSolve)}");

        // PDF export applies only to QC solves and X-ray only to non-QC solves. For example, the
        // QC tab with both boxes ticked gives exportPdf true and exportXRay false.
        var isQcSolve = v.tabs.SelectedIndex == (int)SolveDialogTabIndex.QC;
        var category = isQcSolve ? GarbeRenDefaults.OptionSetsQCCategory : GarbeRenDefaults.OptionSetsCategory;
        var exportPdf = isQcSolve && v.ExportPDF;
        var exportXRay = !isQcSolve && v.ExportXray;

        // With no selected option sets or no selected project files, nothing is dispatched and no
        // message is shown.
        if (selOptSets.Count > 0 && selProjFiles.Count > 0)
        {
            if (v.SolveOnServer)
            {
                // Only UnauthorizedAccessException is caught and any other exception propagates.
                // Notes written before a failure stay in the queue.
                try
                {
                    using (new WaitCursor())
                    {
                        CreateAndSaveDispatchNote(v, lspecfile, selOptSets, selProjFiles, exportViews, isQcSolve, exportPdf);
                    }
                }
                catch (UnauthorizedAccessException ex)
                {
                    MessageBox.Show("Unable to write to the dispatch queue folder. Please check your permissions.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                    Logger.LogWarning(ex);
                }
            }
            else
            {
                // The local path passes the same flags as the server path, with category telling
                // QC solves apart.
                ExtApp.thisApp.ShowSolveOptionSetsProgress(commandData.Application, lspecfile, selOptSets, selProjFiles, exportViews, v.ExportFBX, v.ExportIFC, exportXRay, v.Mirror, v.ExecuteRoutines, v.CloudModel, category, exportPdf );
            }
        }
    }
    
    private static void CreateAndSaveDispatchNote(SolveOptionSets v, string lspecfile, IEnumerable<OptSet> SelOptSets, IEnumerable<RevitProjectFile> SelProjFiles, IEnumerable<ViewModel> exportViews, bool isQcSolve, bool exportPdf)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(CreateAndSaveDispatchNote)}");

        // No sense logging a job per Project File. Projects are always solved in their entirety.
        // Instead, we'll loop over the selected Option Sets and log a job for each one.
        foreach (var optset in SelOptSets)
        {
            // One GUID serves as both the file-name suffix and the JobId, so every note gets its
            // own file in the queue folder.
            var guid = Guid.NewGuid().ToString();
            var dispatchFilePath = $"{v.DispatchQueue}\\garberen.dispatch.note.{guid}.xml";
            var myDAO = DispatchNoteDaoFactory.Create(dispatchFilePath, null);

            // JobPriority is converted by name, so the string form of v.JobPriority must match a
            // JobPriority member or Enum.Parse throws. Every note carries all selected project
            // files, but only the export views whose code matches this set, compared
            // case-insensitively.
            var dispatchNote = new DispatchNoteDto()
            {
                IsRevitJob       = true,
                Source           = (JobSource)Enum.Parse(typeof(JobSource), JobSource.RevitPlugin.ToString()),
                JobId            = guid,
                JobName          = optset.Code,
                JobType          = isQcSolve ? JobType.SolveQC : JobType.SolveMS,
                JobPriority      = (JobPriority)Enum.Parse(typeof(JobPriority), v.JobPriority.ToString()),
                ExportFBX        = v.ExportFBX,
                ExportIFC        = v.ExportIFC,
                ExportXray       = !isQcSolve && v.ExportXray,
                CloudModel       = !isQcSolve && v.CloudModel,
                MirrorPlan       = v.Mirror,
                ExecuteRoutines  = v.ExecuteRoutines,
                ExportPDF        = exportPdf,                
                GarbeRenFile      = new FileInfo(lspecfile),
                CreatedBy        = System.Environment.UserName,
                ProjectFiles     = SelProjFiles.Select(rpf => new RevitProjectFileDto()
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
                                    }).ToList(),
                ExportViews      = exportViews.Where(vmTmp => string.Compare(vmTmp.OptSetCode.ToLower(), optset.Code.ToLower(), ignoreCase: false) == 0)
                                    .Select(vmTmp => new ExportViewDto() { SourceViewName = vmTmp.SourceViewName }).ToList(),
            };

            var noteDTO = dispatchNote;
            // The note is first built from the DTO and then written to the path given to the
            // factory.
            var noteX = myDAO.CreateDispatchNote(noteDTO);
            myDAO.SaveDispatchNote(noteX);
        }
    }

    /// <summary>
    /// Apply any user selected project file selections.
    /// </summary>
    /// <param name="ProjectFiles"></param>
    private static void ApplyUserProjectFileSelections(IEnumerable<RevitProjectFile> ProjectFiles, string lspecfileUser)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(ApplyUserProjectFileSelections)}");

        // Fill previously checked project files.
        var previouslySelectedRPFs = GarbeRenXml.GetUserOptSetFileSels(lspecfileUser);
        foreach (var rpf in previouslySelectedRPFs)
        {
            var found = ProjectFiles.Where(rpfTmp => string.Compare(rpfTmp.GUID.ToLower(), rpf.ToLower(), ignoreCase: false) == 0);
            if (found.Count() > 0)
            {
                var changingFile = found.ElementAtOrDefault(0);
                if (changingFile.IsEnabled)
                    changingFile.IsChecked = true;
            }
        }
    }

    /// <summary>
    /// Each placed view must have a valid master-set view entity, either the current schema or the
    /// older one, to count as a source view. Its option fields come from the separate master-set
    /// data entity.
    /// </summary>
    private static void CollectSourceViews(Document doc, List<ViewSheetModel> masterSetSheets, List<string> sourceViews, List<string> optSetCodes)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(CollectSourceViews)}");

        foreach (var vsm in masterSetSheets)
        {
            // Get views
            var placedViews = vsm.ViewSheet.GetAllPlacedViews();
            foreach (var viewID in placedViews)
            {
                // The data entity is read before the validity check, so it is fetched even for
                // views that end up skipped.
                var vw = doc.GetElement(viewID);
                var viewElementDao = ElementDaoFactory.Create(vw);
                var entityDao = viewElementDao.GetEntity(SchemaProvider.MasterSetViewSchema());
                if (!entityDao.IsValid())
                    entityDao = viewElementDao.GetEntity(SchemaProvider.MasterSetViewSchema_Old());
                var elementDao = viewElementDao.GetEntity(SchemaProvider.MasterSetDataSchema());

                if (!entityDao.IsValid())
                    continue;

                // Placed view IDs are expected to resolve to View elements for this cast.
                var vm = new ViewModel((View)vw)
                {
                    ParentSheet = vsm.ViewSheet
                };
                SheetTools.SetViewModelOptionFields(vm, elementDao);
                sourceViews.Add(vm.SourceViewName);
                optSetCodes.Add(vm.OptSetCode);
                vsm.Views.Add(vm);
            }

            // Sort properties are set from the views in their placed order before they are
            // reordered by option-set code and then by source view name. Sheets with no views are
            // left untouched.
            if (vsm.Views.Count > 0)
            {
                // * Don't change the display order of Views because lock order is important for solve.
                SheetTools.SetSheetSortProperties(vsm);                                  // This perserves view order
                vsm.Views = new ObservableCollection<ViewModel>(vsm.Views.OrderBy(vmTmp => vmTmp.OptSetCode).ThenBy(vmTmp => vmTmp.SourceViewName).ToList());
            }
        }
    }

    /// <summary>
    /// For each distinct code, every option set with exactly that code, compared case-sensitively,
    /// is copied as a new selected OptSet sharing the original's OptSels. Codes with no match are
    /// dropped. For example, codes B, A, B become B, A and then sort to A, B.
    /// </summary>
    private static IEnumerable<OptSet> GetFilteredUsedOptSets(IEnumerable<OptSet> optSets, IEnumerable<string> optSetCodes)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(GetFilteredUsedOptSets)}");

        IEnumerable<OptSet> usedOS;
        var _OptSetCodes = optSetCodes.Distinct().ToList();

        var tempList = new List<OptSet>();
        foreach (string osn in _OptSetCodes)
        {
            foreach (var ost in optSets)
            {
                if (string.Compare(osn, ost.Code, ignoreCase: false) == 0)
                {
                    var newOST = new OptSet(ost.Code, ost.Name)
                    {
                        OptSels = ost.OptSels,
                        IsSelected = true
                    };
                    tempList.Add(newOST);
                }
            }
        }

        usedOS = new ObservableCollection<OptSet>(tempList.OrderBy(ostTmp => ostTmp.Code));

        return usedOS;
    }

    /// <summary>
    /// Produces one checked ViewModel per distinct source view name, sorted by name, so names
    /// repeated across sheets appear once.
    /// </summary>
    private static IEnumerable<ViewModel> GetFilteredSourceView(IEnumerable<string> sourceViews)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(GetFilteredSourceView)}");

        IEnumerable<ViewModel> usedsource;
        var _SourceViews = sourceViews.Distinct().ToList();
        var tempList = new List<ViewModel>();
        foreach (string vn in _SourceViews)
        {
            var source = new ViewModel()
            {
                SourceViewName = vn,
                IsChecked = true
            };
            tempList.Add(source);
        }

        usedsource = new ObservableCollection<ViewModel>(tempList.OrderBy(vmTmp => vmTmp.SourceViewName));

        return usedsource;
    }

    /// <summary>
    /// Sheets are ordered by title first, and LINQ grouping keeps that order within each group.
    /// Groups are ordered by SheetSort and then SheetSubsort.
    /// </summary>
    private static IEnumerable<SheetSortGroup> BuildSheetSortGroups(IEnumerable<ViewSheetModel> viewSheets)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsService)}.{nameof(BuildSheetSortGroups)}");

        IEnumerable<SheetSortGroup> returnList;
        var tempList = new ObservableCollection<SheetSortGroup>();
        var sortGroups = viewSheets.OrderBy(s => s.ViewSheetTitle).GroupBy(s => s.SheetSort, (GroupName, a) => new
        {
            GroupName,
            SheetSortViews = a
        }).OrderBy(a => a.GroupName);

        foreach (var sortGroup in sortGroups)
        {
            var SortGroup = new SheetSortGroup(sortGroup.GroupName);

            var groups = sortGroup.SheetSortViews.GroupBy(s => s.SheetSubsort, (GroupName, a) => new
            {
                GroupName,
                SheetSubsortViews = a
            }).OrderBy(a => a.GroupName);

            foreach (var group in groups)
            {
                var SheetsGroup = new SheetSubsortGroup(group.GroupName);

                foreach (var sheet in group.SheetSubsortViews)
                {
                    // Sheets without source views are left out, and each kept sheet gets a
                    // back-reference to its subsort group.
                    if (sheet.Views.Count > 0)
                    {
                        SheetsGroup.Sheets.Add(sheet);
                        sheet.SheetSubsortGroup = SheetsGroup;
                    }
                }

                // Empty subsort groups and empty sort groups are dropped, and the kept ones start
                // collapsed.
                if (SheetsGroup.Sheets.Count > 0)
                {
                    SheetsGroup.IsExpanded = false;
                    SortGroup.SheetSubsorts.Add(SheetsGroup);
                }
            }

            if (SortGroup.SheetSubsorts.Count > 0)
            {
                SortGroup.IsExpanded = false;
                tempList.Add(SortGroup);
            }
        }

        returnList = tempList;

        return returnList;
    }

    
    /// <summary>
    /// Writes an XML file named after the solved file, with a SolvedProject root that records the
    /// solved file's name without extension and the project file name.
    /// </summary>
    public static void SaveSolvedProjectXml(FileInfo slvFile, RevitProjectFile rpf)
    {
        Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(SaveSolvedProjectXml)}");

        try
        {
            var xmlfile = new XDocument(
                new XDeclaration("1.0", null, null));

            var root = new XElement("SolvedProject");
            root.Add(new XAttribute("RevitFileName", Path.GetFileNameWithoutExtension(slvFile.FullName)));
            root.Add(new XAttribute("ProjectFileName", rpf.FileName));
            xmlfile.Add(root);

            // The XML sits beside the solved model with the extension swapped, so
            // C:\out\A_solved.rvt gives C:\out\A_solved.xml.
            var solveProjectInfoFilePath = Path.Combine(slvFile.DirectoryName, Path.GetFileNameWithoutExtension(slvFile.FullName) + ".xml");
            xmlfile.Save(solveProjectInfoFilePath);
        }
        catch (Exception ex)
        {
            // Any failure is logged as a warning and swallowed, so the caller cannot tell whether
            // the file was written.
            Logger.LogWarning(ex);
            return;
        }        
    }
}
