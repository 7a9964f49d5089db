/*
 * Implements a Revit external command that fills a modal settings window from three stores and, if
 * the user confirms, writes the edited values back. The stores are application settings read
 * through SettingTools.GetAppSetting, an XML file located from the project by GarbeRenDefaults,
 * and settings kept in the project itself through schemas from SchemaProvider. Project and cleanup
 * settings are read twice: one copy is kept as a baseline and the other is bound to the view, and
 * comparing the two decides whether the XML is rewritten. Model edits after the dialog run inside
 * one transaction group, and Revit failure messages from that work are shown afterwards.
 * PopulateQcPdfExportSetting and SaveQcPdfExportSetting move the QC sheet set and PDF settings
 * pair between the project and the view, and both depend on FindModelByElementId to match stored
 * ids.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using QlmLicenseLib;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Interop;
using Application = Autodesk.Revit.ApplicationServices.Application;
using Settings = GarbeRen.Revit.Views.Settings;

namespace GarbeRen.Revit.Commands;

/// <summary>
/// Manual transaction mode means Revit opens no transaction for the command, so every model change
/// below needs the explicit TransactionGroup and Transaction it runs in.
/// </summary>
[Transaction(TransactionMode.Manual)]
[Regeneration(RegenerationOption.Manual)]
public class EditSettings : IExternalCommand
{
    /// <summary>
    /// Returns Cancelled when project initialization fails and Failed when any exception escapes,
    /// after logging it. It returns Succeeded in every other case, including when the user closes
    /// the dialog without confirming.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("GarbeRen - Settings");

            UIApplication uiApp = commandData.Application;
            Application app = commandData.Application.Application;
            Document project = commandData.Application.ActiveUIDocument.Document;
            var garbeRenFile = GarbeRenDefaults.GetGarbeRenXML(project);
            // When initialization fails the command stops before any view is built, so nothing is
            // read or saved.
            if (!SettingTools.InitializeProject(project, garbeRenFile)) { return Result.Cancelled; }

            // projFile keys the project details in the XML. Cloud models use the document title,
            // workshared models use the central model's file name so that all local copies share
            // one entry, and other models use their own file name. For example, a central file
            // named Site.rvt gives "Site".
            string projFile = "";
            if (project.IsModelInCloud) projFile = project.Title;
            else
            {
                if (project.IsWorkshared)
                {
                    var userpath = ModelPathUtils.ConvertModelPathToUserVisiblePath(project.GetWorksharingCentralModelPath());
                    projFile = Path.GetFileNameWithoutExtension(userpath);
                }
                else
                {
                    projFile = Path.GetFileNameWithoutExtension(project.PathName);
                }
            }

            // Every property assigned below must be set before ShowDialog, because the dialog
            // shows whatever the view holds when it opens.
            var settingsView = new Settings(project, uiApp);

            #region Global Settings
            settingsView.DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder");
            settingsView.DefaultJobLocation = SettingTools.GetAppSetting("DefaultJobLocation");
            settingsView.DefaultNotifyEmailAddress = SettingTools.GetAppSetting("DefaultNotifyEmailAddress");
            settingsView.ServerAdministratorEmail = SettingTools.GetAppSetting("ServerAdministratorEmail");
            try
            {
                // A non-numeric stored value throws, and the priority falls back to No_priority.
                // A number outside the enum is accepted as it is.
                settingsView.SelGlobalPriority = (GlobalPriority)Convert.ToInt32(SettingTools.GetAppSetting("GlobalPriority"));
            }
            catch (Exception ex)
            {
                settingsView.SelGlobalPriority = GlobalPriority.No_priority;
            }
            #endregion

            #region Project Options
            // currentProjectSettings stays untouched as the baseline for the change check after
            // the dialog, while the second read is the copy the view edits.
            var currentProjectSettings = Common.GarbeRenXml.GetProjectSettings(garbeRenFile);
            settingsView.ProjectSettings = Common.GarbeRenXml.GetProjectSettings(garbeRenFile);

            //Label Options
            settingsView.CenterLabelMaxObjectExtents = new ViewModels.UnitViewModel(project);
            settingsView.GroupLabelsMaxObjectDistance = new ViewModels.UnitViewModel(project);
            // Stored distances are in feet and are converted here to the project's display unit
            // system, with millimeters as the metric unit. After the dialog they are converted
            // back with FromDisplayToFeetDouble.
            settingsView.CenterLabelMaxObjectExtents.UserInputTypeDouble = ConverterUnit.FromFeetToDisplayDouble(settingsView.ProjectSettings.CenterLabelMaxObjectExtents, project.DisplayUnitSystem, UnitTypeId.Millimeters);
            settingsView.GroupLabelsMaxObjectDistance.UserInputTypeDouble = ConverterUnit.FromFeetToDisplayDouble(settingsView.ProjectSettings.GroupLabelsMaxObjectDistance, project.DisplayUnitSystem, UnitTypeId.Millimeters);
            // Only imperial projects get a hint, telling users to type decimal feet. Metric
            // projects keep whatever hint UnitViewModel starts with.
            if (project.DisplayUnitSystem == DisplayUnit.IMPERIAL)
            {
                settingsView.CenterLabelMaxObjectExtents.Hint = "Enter values in decimal feet without the feet symbol.";
                settingsView.GroupLabelsMaxObjectDistance.Hint = settingsView.CenterLabelMaxObjectExtents.Hint;
            }

            #endregion

            #region Project Cleanup
            // The same baseline pattern is used for cleanup: the first read is compared against
            // the view's copy after RefreshViewSettings has run. Before the dialog opens, the
            // cleanup settings are rewritten to the XML if any of the nine flags then differ.
            var currentCleanUpSettings = Common.GarbeRenXml.GetCleanUpSettings(garbeRenFile);
            settingsView.CleanUpSettings = Common.GarbeRenXml.GetCleanUpSettings(garbeRenFile);
            settingsView.RefreshViewSettings();

            settingsView.Export3DViews = new(SettingTools.GetExport3DViews(project));
            // The project's default text note type is the fallback when no option label text type
            // has been stored.
            ElementId defaultTextTypeID = project.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);

            settingsView.PurgeAfterSolve = SettingTools.GetBoolProjectSetting(project, SchemaProvider.PurgeAfterSolveSchema());

            FilteredElementCollector collector = new FilteredElementCollector(project).OfClass(typeof(TextNoteType));
            // Text note types are sorted by name for the dropdown. The stored selection is matched
            // by Id against this same list, so the list must be filled first.
            settingsView.TextNoteTypes = new System.Collections.ObjectModel.ObservableCollection<TextNoteType>(from tnt in collector.Select(tnt => (TextNoteType)tnt) orderby tnt.Name select tnt);

            ElementId tmpId = SettingTools.GetElemIdProjectSetting(project, SchemaProvider.OptionLabelTextTypeSchema());
            // A null or invalid stored id falls back to the default type. If neither id is in the
            // list, OptionLabelTextType is left unset.
            if (tmpId == null || tmpId == ElementId.InvalidElementId) tmpId = defaultTextTypeID;

            var qTmp = settingsView.TextNoteTypes.Where(elem => elem.Id == tmpId);
            if (qTmp.Count() > 0) settingsView.OptionLabelTextType = qTmp.ElementAtOrDefault(0);

            settingsView.LineStyles = new(ProjectTools.GetLineStyles(project));
            ElementId styleId = SettingTools.GetElemIdProjectSetting(project, SchemaProvider.OptionLabelLineStyleSchema());
            // The stored line style is matched by Id.Value. When there is no match or no stored
            // id, OptionLabelLineStyle stays unset and a null id is saved for it later.
            if (styleId != null) foreach (Element elem in settingsView.LineStyles) if (elem.Id.Value == styleId.Value) { settingsView.OptionLabelLineStyle = elem; break; }

            // Add "None" to the front of the list
            var rpscTmp = new CategoryModel(null, true);
            // The entry with a null category is selected first, so it stays the selection when no
            // stored subcategory is found.
            settingsView.RefPlaneSubCats.Add(rpscTmp);
            settingsView.SelRefPlaneSubCat = settingsView.RefPlaneSubCats[0];

            //reload the subcats
            Category rpCat = Category.GetCategory(project, BuiltInCategory.OST_CLines);
            // The subcategories of the reference plane category (OST_CLines) are appended after
            // the leading entry.
            foreach (Category cat in rpCat.SubCategories) settingsView.RefPlaneSubCats.Add(new CategoryModel(cat, true));

            //restore the previous selection
            int existingSubCatIDVal = -1;
            // existingSubCatIDVal keeps -1 when nothing is stored. That matches the -1 used for
            // the "None" choice in the change check after the dialog.
            ElementId existingSubCatID = SettingTools.GetElemIdProjectSetting(project, SchemaProvider.ReferencePlaneSubCategorySchema());
            if (existingSubCatID != null)
            {
                // Only the numeric value is kept for the later change check, and the cast
                // truncates ids that exceed the int range. If the stored id no longer resolves,
                // GetElement returns null and the "None" entry stays selected.
                existingSubCatIDVal = (int)existingSubCatID.Value;
                Element currWall = project.GetElement(existingSubCatID);
                // The stored element is matched to a list entry by name, not by id, and the first
                // entry with that name wins. Null entries are skipped.
                if (currWall != null) foreach (var c in settingsView.RefPlaneSubCats) if (c != null) if (c.Name == currWall.Name) { settingsView.SelRefPlaneSubCat = c; break; }
            }

            settingsView.LotJobSheetSets = new(SettingTools.GetLotJobSheetSets(project));
            settingsView.FilteredLotJobSheetSets = new(SettingTools.GetFilteredLotJobSheetSets(project));

            settingsView.GlobalExportPDFSettingsList = new(ProjectTools.GetExportPDFSettingsList(project, true));
            ElementId globalProjExpSetting = SettingTools.GetElemIdProjectSetting(project, SchemaProvider.LotJobExportPDFSettingSchema());
            // A stored id that is null or invalid leaves GlobalExportPDFSettingsModel unset. List
            // entries whose ExportPDFSettings is null are skipped during matching.
            if (globalProjExpSetting != null && globalProjExpSetting != ElementId.InvalidElementId)
            {
                foreach (var m in settingsView.GlobalExportPDFSettingsList)
                {
                    if (m.ExportPDFSettings != null && m.ExportPDFSettings.Id.Value == globalProjExpSetting.Value) { settingsView.GlobalExportPDFSettingsModel = m; break; }
                }
            }

            // QC PDF Export Settings using ViewSheetSet
            settingsView.QcViewSheetSetList = new(ProjectTools.GetViewSheetSetList(project));
            // Both QC lists have to be filled before PopulateQcPdfExportSetting, because it only
            // selects entries that already exist in them.
            settingsView.QcExportPDFSettingsList = new(ProjectTools.GetExportPDFSettingsList(project, true));
            PopulateQcPdfExportSetting(project, settingsView);

            settingsView.ProjectFiles = new(Common.GarbeRenXml.GetRevitProjectFiles(garbeRenFile));
            // Solve routines are shown in ascending SortOrder.
            settingsView.SolveRoutines = new(SettingTools.GetSolveRoutines(garbeRenFile).OrderBy(sr => sr.SortOrder));
            settingsView.LotExcludeFolders = new(Common.GarbeRenXml.GetLotExcludeFolders(garbeRenFile));
            settingsView.LotExcludeFilesAndFolders = new(Common.GarbeRenXml.GetLotExcludeFilesAndFolders(garbeRenFile));
            settingsView.PostLotExcludeFilesAndFolders = new(Common.GarbeRenXml.GetPostLotExcludeFilesAndFolders(garbeRenFile));

            //If anything changed - save changes
            if (currentCleanUpSettings.IsSelectAllSelected != settingsView.CleanUpSettings.IsSelectAllSelected ||
                currentCleanUpSettings.IsProjectFileSelected != settingsView.CleanUpSettings.IsProjectFileSelected ||
                currentCleanUpSettings.IsSheetsFileSelected != settingsView.CleanUpSettings.IsSheetsFileSelected ||
                currentCleanUpSettings.IsXMLFileSelected != settingsView.CleanUpSettings.IsXMLFileSelected ||
                currentCleanUpSettings.IsBackupSolvedFilesSelected != settingsView.CleanUpSettings.IsBackupSolvedFilesSelected ||
                currentCleanUpSettings.IsBackupRevitFilesSelected != settingsView.CleanUpSettings.IsBackupRevitFilesSelected ||
                currentCleanUpSettings.IsPostBackupRevitFilesSelected != settingsView.CleanUpSettings.IsPostBackupRevitFilesSelected ||
                currentCleanUpSettings.IsSolvedXMLFileSelected != settingsView.CleanUpSettings.IsSolvedXMLFileSelected ||
                currentCleanUpSettings.IsSolveHistoryXMLFileSelected != settingsView.CleanUpSettings.IsSolveHistoryXMLFileSelected) Common.GarbeRenXml.SaveCleanUpSettings(garbeRenFile, settingsView.CleanUpSettings);

            #endregion

            #region Project Plan Label Preferences

            // cats holds the details stored for this projFile. They are used only to pre-check
            // matching entries in the list built below.
            List<ProjectDetailsCategory> cats = Common.GarbeRenXml.GetProjectDetails(garbeRenFile, projFile);

            FilteredElementCollector densColl = new FilteredElementCollector(project);
            densColl.OfCategory(BuiltInCategory.OST_ProjectInformation);

            // The project information element is taken as the first element the category collector
            // returns.
            ProjectInfo pi = (ProjectInfo)densColl.Select(projInfo => projInfo).ElementAtOrDefault(0);
            Parameter[] parameters = pi.GetOrderedParameters().ToArray();
            // Only string parameters are listed. Each is grouped under its parameter group's
            // label, and a category is created the first time a label appears (compared
            // case-insensitively). An entry is pre-checked when the stored category with that
            // label holds an entry of the same name, ignoring case. For example, "Client Name"
            // under "Identity Data" is checked if "identity data" holds "client name".
            foreach (Parameter param in parameters)
            {
                if (param.StorageType == StorageType.String)
                {
                    string sTabName = LabelUtils.GetLabelForGroup(param.Definition.GetGroupTypeId());
                    ProjectDetailsCategory pdc;
                    var pdcList = settingsView.ProjectDetails.Where(pdcTmp => pdcTmp.Name.ToLower() == sTabName.ToLower()).ToList();
                    if (pdcList.Count < 1) { pdc = new ProjectDetailsCategory(sTabName); settingsView.ProjectDetails.Add(pdc); }
                    else pdc = pdcList[0];

                    // The entry shows the parameter's display string from AsValueString.
                    ProjectDetailsEntry pde = new(param.Definition.Name, param.AsValueString());
                    var q = cats.Where(pdcTmp => pdcTmp.Name.ToLower() == sTabName.ToLower());
                    if (q.Count() > 0)
                    {
                        ProjectDetailsCategory pdcTmp = q.ElementAtOrDefault(0);
                        if (pdcTmp.Entries.Where(pdeTmp => pdeTmp.Name.ToLower() == pde.Name.ToLower()).Count() > 0) pde.IsChecked = true;
                    }
                    pdc.Entries.Add(pde);
                }
            }

            #endregion

            #region Autodesk Docs
            settingsView.SelHub = new(Common.GarbeRenXml.GetAutodeskDocsSelHubSettings(garbeRenFile));
            settingsView.SelProject = new(Common.GarbeRenXml.GetAutodeskDocsSelProjectSettings(garbeRenFile));
            settingsView.SelFolder = new(Common.GarbeRenXml.GetAutodeskDocsSelFolderSettings(garbeRenFile));
            settingsView.IsVersionLimit = Common.GarbeRenXml.GetAutodeskDocsEnableVersionLimitSettings(garbeRenFile);
            settingsView.MaxSolvedProjectsToKeep = Common.GarbeRenXml.GetAutodeskDocsMaxSolvedProjectsToKeepSettings(garbeRenFile);
            settingsView.IncludeNonRevitFileInACCUpload = Common.GarbeRenXml.GetAutodeskDocsIncludeNonRevitFileInACCUploadSettings(garbeRenFile);
            #endregion

            // Making Revit's main window the owner keeps the dialog above Revit and ties it to
            // Revit's window.
            var interop = new WindowInteropHelper(settingsView);
            interop.Owner = uiApp.MainWindowHandle;

            // Everything below runs only when the dialog returns true. Cancelling skips all
            // saving, but the panels are still refreshed afterwards.
            if (settingsView.ShowDialog() == true)
            {
                SettingTools.SaveAppSetting("DispatchQueueFolder", settingsView.DispatchQueue);
                SettingTools.SaveAppSetting("DefaultJobLocation", settingsView.DefaultJobLocation);
                SettingTools.SaveAppSetting("DefaultNotifyEmailAddress", settingsView.DefaultNotifyEmailAddress);
                // The priority is stored as its integer value in text, which is the form the load
                // path parses with Convert.ToInt32.
                SettingTools.SaveAppSetting("GlobalPriority", ((int)settingsView.SelGlobalPriority).ToString());

                Common.GarbeRenXml.SaveLotExcludeFolders(garbeRenFile, settingsView.LotExcludeFolders.ToList());
                Common.GarbeRenXml.SaveLotExcludeFilesAndFolders(garbeRenFile, settingsView.LotExcludeFilesAndFolders.ToList());
                Common.GarbeRenXml.SavePostLotExcludeFilesAndFolders(garbeRenFile, settingsView.PostLotExcludeFilesAndFolders.ToList());
                Common.GarbeRenXml.SaveCleanUpSettings(garbeRenFile, settingsView.CleanUpSettings);
                SettingTools.SaveLotJobSheetSets(project, settingsView.LotJobSheetSets.ToList());

                Common.GarbeRenXml.SaveAutodeskDocsSelHubSettings(garbeRenFile, settingsView.SelHub.Id);
                Common.GarbeRenXml.SaveAutodeskDocsSelProjectSettings(garbeRenFile, settingsView.SelProject.Id);
                Common.GarbeRenXml.SaveAutodeskDocsSelFolderSettings(garbeRenFile, settingsView.SelFolder.Id);
                Common.GarbeRenXml.SaveAutodeskDocsEnableVersionLimitSettings(garbeRenFile, settingsView.IsVersionLimit);
                Common.GarbeRenXml.SaveAutodeskDocsMaxSolvedProjectsToKeepSettings(garbeRenFile, settingsView.MaxSolvedProjectsToKeep);
                Common.GarbeRenXml.SaveAutodeskDocsDisableBackupGarberenXMLSettings(garbeRenFile, settingsView.DisableBackupGarberenXML);
                SettingTools.SaveAppSetting("DisableBackupLspecField", settingsView.DisableBackupGarberenXML.ToString());
                Common.GarbeRenXml.SaveAutodeskDocsIncludeNonRevitFileInACCUploadSettings(garbeRenFile, settingsView.IncludeNonRevitFileInACCUpload);
                SettingTools.SaveAppSetting("IncludeGarberenXML", settingsView.IncludeGarberenXML.ToString());
                SettingTools.SaveAppSetting("IncludeUserXML", settingsView.IncludeUserXML.ToString());
                SettingTools.SaveAppSetting("IncludeHistoryXML", settingsView.IncludeHistoryXML.ToString());
                SettingTools.SaveAppSetting("IncludeConnectPendingDatabase", settingsView.IncludeConnectDb.ToString());

                ElementId selectedElemID = null;
                SettingTools.SaveElemIdProjectSetting(project, SchemaProvider.LotJobExportPDFSettingSchema(), selectedElemID);

                SaveQcPdfExportSetting(project, settingsView);

                // RollBackFailures is switched on and a fresh SolveLog is set before the model
                // edits, because its RevitFailureMessages are read once the group ends. Both are
                // reset afterwards.
                ExtApp.thisApp.RollBackFailures = true;
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
                // The group combines the transactions below into one undo entry through
                // Assimilate. If an exception skips Assimilate, disposing the still-open group
                // rolls its changes back.
                using (TransactionGroup tg = new TransactionGroup(project, "Edit GarbeRen Settings"))
                {
                    tg.Start();
                    settingsView.SaveViewSettings(false);

                    SettingTools.SaveExport3DViews(project, settingsView.Export3DViews.ToList());

                    //save custom preferences
                    SettingTools.SaveBoolProjectSetting(project, SchemaProvider.PurgeAfterSolveSchema(), settingsView.PurgeAfterSolve);
                    int worksetOption;
                    if (settingsView.PreserveWorksets) worksetOption = 1; else worksetOption = 2;

                    //option label item type
                    SettingTools.SaveElemIdProjectSetting(project, SchemaProvider.OptionLabelTextTypeSchema(), settingsView.OptionLabelTextType.Id);

                    //see if the ref planbe subcat has been changed, if so, update the option extent ref planes
                    int selItemID = -1;
                    // Choosing "None" gives -1, the same value used when nothing was stored.
                    // Keeping "None" with nothing stored therefore triggers no update. Changing
                    // from nothing stored (-1) to a subcategory with id 12345 does trigger one.
                    if (settingsView.SelRefPlaneSubCat.Category != null) selItemID = (int)settingsView.SelRefPlaneSubCat.Category.Id.Value;
                    if (existingSubCatIDVal != selItemID)
                    {
                        ElementId refPlanesSubCatId = null;
                        if (settingsView.SelRefPlaneSubCat.Category != null) refPlanesSubCatId = settingsView.SelRefPlaneSubCat.Category.Id;
                        SettingTools.SaveElemIdProjectSetting(project, SchemaProvider.ReferencePlaneSubCategorySchema(), refPlanesSubCatId);

                        //get list of ref planes used in scope box options
                        var newRefPlanes = new List<ReferencePlane>();
                        foreach (var sbo in OptionTools.GetScopeBoxOptions(project))
                        {
                            foreach (var co in sbo.Conditions)
                            {
                                if (co.FromPlane1 != null) { var q = newRefPlanes.Where(rp => rp.Id.Value == co.FromPlane1.Id.Value); if (q.Count() < 1) newRefPlanes.Add(co.FromPlane1); }
                                if (co.FromPlane2 != null) { var q = newRefPlanes.Where(rp => rp.Id.Value == co.FromPlane2.Id.Value); if (q.Count() < 1) newRefPlanes.Add(co.FromPlane2); }
                                if (co.ToPlane1 != null) { var q = newRefPlanes.Where(rp => rp.Id.Value == co.ToPlane1.Id.Value); if (q.Count() < 1) newRefPlanes.Add(co.ToPlane1); }
                                if (co.ToPlane2 != null) { var q = newRefPlanes.Where(rp => rp.Id.Value == co.ToPlane2.Id.Value); if (q.Count() < 1) newRefPlanes.Add(co.ToPlane2); }
                            }
                        }

                        //do the update using the arrays...
                        using (Transaction tr = new Transaction(project, "Update Scope Box Option Reference Planes"))
                        {
                            tr.Start();
                            // "None" is saved to the schema as a null id but written to the plane
                            // parameter as InvalidElementId.
                            if (refPlanesSubCatId == null) refPlanesSubCatId = ElementId.InvalidElementId;
                            // Every collected plane gets the chosen subcategory inside this
                            // transaction, which belongs to the surrounding group.
                            foreach (var rp in newRefPlanes) rp.get_Parameter(BuiltInParameter.CLINE_SUBCATEGORY).Set(refPlanesSubCatId);
                            tr.Commit();
                        }
                    }

                    //option label line style
                    ElementId elmID = null;
                    if (settingsView.OptionLabelLineStyle != null) elmID = settingsView.OptionLabelLineStyle.Id;
                    SettingTools.SaveElemIdProjectSetting(project, SchemaProvider.OptionLabelLineStyleSchema(), elmID);

                    // Assimilate merges the group's transactions into a single undo step.
                    tg.Assimilate();
                }
                ExtApp.thisApp.RollBackFailures = false;

                // Duplicate failure messages are removed before the log window is shown, and the
                // solve log is then cleared.
                if (ExtApp.thisApp.sl.RevitFailureMessages.Count > 0) { ProjectTools.RemoveDuplicateFailureMessages(); FailureMessageLog log = new FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages); log.ShowDialog(); }
                ExtApp.thisApp.sl = null;

                //convert back into feet and save settings to project
                settingsView.ProjectSettings.CenterLabelMaxObjectExtents = ConverterUnit.FromDisplayToFeetDouble(settingsView.CenterLabelMaxObjectExtents.UserInputTypeDouble, project.DisplayUnitSystem, UnitTypeId.Millimeters);
                settingsView.ProjectSettings.GroupLabelsMaxObjectDistance = ConverterUnit.FromDisplayToFeetDouble(settingsView.GroupLabelsMaxObjectDistance.UserInputTypeDouble, project.DisplayUnitSystem, UnitTypeId.Millimeters);
                // XrayDatabase is compared ignoring case, so a change that only alters letter case
                // does not trigger a save on its own.
                if (currentProjectSettings.IsRotatedPlan != settingsView.ProjectSettings.IsRotatedPlan ||
                    currentProjectSettings.CenterLabelMaxObjectExtents != settingsView.ProjectSettings.CenterLabelMaxObjectExtents ||
                    currentProjectSettings.GroupLabelsMaxObjectDistance != settingsView.ProjectSettings.GroupLabelsMaxObjectDistance ||
                    currentProjectSettings.IgnoreWarningsWithoutResolutions != settingsView.ProjectSettings.IgnoreWarningsWithoutResolutions ||
                    currentProjectSettings.XrayDatabase.ToLower() != settingsView.ProjectSettings.XrayDatabase.ToLower() ||
                    currentProjectSettings.ReloadLinkedDrawingsAfterSolve != settingsView.ProjectSettings.ReloadLinkedDrawingsAfterSolve)
                    Common.GarbeRenXml.SaveProjectSettings(garbeRenFile, settingsView.ProjectSettings);

                // Project details are saved under projFile every time the dialog is confirmed,
                // even if nothing in them changed.
                Common.GarbeRenXml.SaveProjectDetails(garbeRenFile, projFile, settingsView.ProjectDetails.ToList());
                
            }
            // The panels refresh whether or not the dialog was confirmed. ServerPanel is refreshed
            // only when it exists.
            ExtApp.thisApp.EditOptionsPanel.RefreshAll();
            if (ExtApp.thisApp.ServerPanel != null) ExtApp.thisApp.ServerPanel.RefreshAll();

            return Result.Succeeded;
        }
        catch (Exception ex)
        {
            // Any exception is logged with the command name and reported to Revit as Failed.
            Logger.HandleAndLogCriticalException(string.Format("Unhandled exception in {0}", nameof(EditSettings)), ex);
            return Result.Failed;
        }
    }

    /// <summary>
    /// Reads the stored pair, with Item1 as the sheet set id and Item2 as the PDF settings id. If
    /// nothing is stored, the view's selections are left alone. Each id is matched on its own, so
    /// an id with no match leaves only its own selection unchanged.
    /// </summary>
    private void PopulateQcPdfExportSetting(Document doc, Settings v)
    {
        Logger.LogDebug(string.Format("{0}.{1}", nameof(EditSettings), nameof(PopulateQcPdfExportSetting)));

        // Get ViewSheetSet and ExportPDFSettings from project file settings
        var qcSetting = SettingTools.GetQcPdfExportSetting(doc);
        if (qcSetting == null) return;
        var viewSheetSetId = qcSetting.Item1;
        var exportPDFSettingsId = qcSetting.Item2;

        // Find the matching ViewSheetSetModel and ExportPDFSettingsModel
        // Using generic matching on ElementId.Value
        var viewSheetSetModel = FindModelByElementId(v.QcViewSheetSetList, viewSheetSetId, m => m.ViewSheetSet?.Id);
        // The selection is set only when a match is found, so a default chosen by the view
        // survives a missing sheet set.
        if (viewSheetSetModel != null) v.SelQcViewSheetSet = viewSheetSetModel;

        var exportPDFSettingsModel = FindModelByElementId(v.QcExportPDFSettingsList, exportPDFSettingsId, m => m.ExportPDFSettings?.Id);
        if (exportPDFSettingsModel != null) v.SelQcExportPDFSettings = exportPDFSettingsModel;
    }

    /// <summary>
    /// Finds a model in a collection by matching its ElementId with a target ElementId.
    /// </summary>
    private static T? FindModelByElementId<T>(IEnumerable<T> models, ElementId? targetId, Func<T, ElementId?> idSelector) where T : class
    {
        Logger.LogDebug(string.Format("{0}.{1}", nameof(EditSettings), nameof(FindModelByElementId)));

        // A null or invalid target returns null without scanning. This is how both a missing
        // setting and a cleared dropdown read back as "no match".
        if (targetId == null || targetId == ElementId.InvalidElementId) return null;

        foreach (var model in models)
        {
            // The selector may return null for entries without an element, and those entries are
            // skipped. The first entry with an equal Id.Value is returned.
            var modelId = idSelector(model);
            if (modelId != null && modelId.Value == targetId.Value)
                return model;
        }
        return null;
    }

    /// <summary>
    /// An empty dropdown, or an entry without an element, is saved as InvalidElementId, which
    /// PopulateQcPdfExportSetting later treats as nothing selected.
    /// </summary>
    private void SaveQcPdfExportSetting(Document doc, Settings v)
    {
        Logger.LogDebug(string.Format("{0}.{1}", nameof(EditSettings), nameof(SaveQcPdfExportSetting)));

        // Get ViewSheetSet from dropdown and save to project
        ElementId viewSheetSetId = ElementId.InvalidElementId;
        if (v.SelQcViewSheetSet != null && v.SelQcViewSheetSet.ViewSheetSet != null)
            viewSheetSetId = v.SelQcViewSheetSet.ViewSheetSet.Id;

        // Get ExportPDFSettings from dropdown and save to the project
        ElementId exportPDFSettingsId = ElementId.InvalidElementId;
        if (v.SelQcExportPDFSettings != null && v.SelQcExportPDFSettings.ExportPDFSettings != null)
            exportPDFSettingsId = v.SelQcExportPDFSettings.ExportPDFSettings.Id;

        // The sheet set and the PDF settings are saved together as one pair, matching the single
        // read in PopulateQcPdfExportSetting.
        SettingTools.SaveQcPdfExportSetting(doc, viewSheetSetId, exportPDFSettingsId);
    }
}
