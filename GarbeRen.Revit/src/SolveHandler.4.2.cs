/*
 * Runs the solve operation named by the handler's request field inside Revit's external-event
 * callback, branching once on that value into preview, in-place, partial, reverse, active-project,
 * multi-family, multi-family edit, multiple-project, option-set and lot solves. The branches share
 * handler fields such as lspecFile, OptSels, Mirror, ExecRoutines, the export flags and the
 * selected project files, and record failures on ExtApp.thisApp.sl, which they set to a new
 * SolveLog per solve or per file. The branches that write solved copies follow one order: unload
 * matching links, copy or open the model, repoint its links into the output folder, run
 * SolveTools.SolveProject, optionally mirror and run routines, export, save, close, reload links,
 * then queue or upload cloud results. The warning-suppression flags on ExtApp.thisApp are raised
 * around solves and cleared on success, in the branch catch blocks and in the outer catch.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.PointClouds;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Windows;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.ViewModels;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.AutoDesk.Civil3D;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.PCP.Resync;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using StockLibrary;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text.Json;
using System.Timers;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using View = Autodesk.Revit.DB.View;


namespace GarbeRen.Revit
{
    public partial class SolveHandler : IExternalEventHandler
    {
        /// <summary>
        /// Revit calls this from its external-event loop on the API thread. Because the method is
        /// async void, at the first await that does not complete synchronously (the mirror process,
        /// a multi-family unit solve or the lot strategy) control returns to Revit, and the rest of
        /// the branch runs as a continuation. An exception after that point is only handled by the
        /// try blocks written here. A request value that matches no branch falls through every
        /// test, so the run only logs the request name and then sets ExtApp.thisApp.sl to null.
        /// </summary>
        public async void Execute(UIApplication app)
        {
            Logger.LogInfo($"SolveHandler.{request.ToString()}");

            // All three handles come from ActiveUIDocument, so Execute needs an active document.
            // These lines, the project directory lookup and the settings read all run before the
            // outer try, so an exception here is not caught by any catch in this method.
            var uiApp = app.ActiveUIDocument.Application;
            var uiDoc = app.ActiveUIDocument;
            var doc = uiDoc.Document;
            // projectDir is the base for every output written below: the solved and option-set
            // category folders, SolveHistory.xml for previews, and the folder passed to each
            // WriteSolveLog and UploadNonRevitFiles call.
            var projectDir = GarbeRenDefaults.GetProjectDir(doc);
            // The default-constructed settings stay in place when lspecFile is null or empty.
            // Later reads of settings.IgnoreWarningsWithoutResolutions then get that type's
            // default instead of a value parsed from the file.
            var settings = new ProjectSettings();
            if (!string.IsNullOrEmpty(lspecFile))
                settings = GarbeRenXml.GetProjectSettings(lspecFile);

            // Bundles the application handles, document, project folder and settings for
            // SolveMultiFamilyUnit and AssembleStripDrawing. Only the multi-family and
            // multi-family edit branches pass this context on.
            MultiFamilySolveContext multiFamilyCtx = new MultiFamilySolveContext
            {
                App = app,
                UiApp = uiApp,
                Doc = doc,
                ProjectDir = projectDir,
                Settings = settings
            };

            // Not reassigned anywhere in Execute, so the in-place, partial and reverse solves all
            // receive the empty string held here.
            var currentDocumentFullPath = "";
            // Stays null unless the APS check below passes. It is only read where
            // isAPSAuthenticated and enableVersionLimit are both true, and then it collects each
            // distinct cleanup folder id once for PerformVersionLimitCleanup.
            List<string>? cleanupFolderIds = null;
            // Cloud handling needs both a current token and the CloudModel flag; with either
            // missing, every branch takes its local-file path. The multi-family branches later
            // overwrite this flag with the SaveAsCloudModel value returned for each solved unit.
            bool isAPSAuthenticated = TokenHandler.CurrentToken != null && CloudModel;
            bool enableVersionLimit = false;
            if (isAPSAuthenticated)
            {
                // The version-limit setting is read from lspecFile only for authenticated runs. In
                // every other run it stays false, so no cleanup folder ids are gathered.
                enableVersionLimit = GarbeRenXml.GetAutodeskDocsEnableVersionLimitSettings(lspecFile);
                cleanupFolderIds = new List<string>();
            }
            var foldersContainOriginalNameAndBackUp = new List<string>();

            // The outer try catches anything the branch-level handlers let through. Its catch logs
            // the error as critical and clears both warning flags, so a failed solve does not
            // leave warnings suppressed for later Revit work.
            try
            {
                // Preview runs the whole solve inside a transaction group that is rolled back once
                // the preview window closes. The active model therefore ends unchanged, apart from
                // views that are closed and settings outside the group.
                if (request == SolveRequest.PreviewSolve)
                {
                    // The log is created before the model is prepared, so a preparation failure
                    // can still be recorded on it.
                    ExtApp.thisApp.sl = new SolveLog(request);
                    var solveItemList = new List<SolveItems>();
                    try
                    {
                        // ProcessProjectFile appends to solveItemList by ref, and only the first
                        // entry is used below as the document information for SolveProject. The
                        // null first argument is passed the same way in the active-project branch.
                        ProcessProjectFile(null, doc, app, ref solveItemList);
                    }
                    catch (Exception ex)
                    {
                        // The SetProjectError/ClearProjectError pair wrapped around each catch
                        // body here sets and then clears the Visual Basic runtime's Err state. It
                        // does not rethrow, so after the pair, control continues wherever the
                        // catch body leads.
                        ProjectData.SetProjectError(ex);
                        Exception e = ex;
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(e.StackTrace, "An error occurred while preparing the model"));
                        Logger.LogDebug("Failed to prepare model. Exception: " + e.Message);
                        Logger.LogWarning(e);
                        MessageBox.Show("An error occurred while preparing the model: " + e.Message + "\r\n\r\n", "GarbeRen - Solve Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                        // The return below skips the reset at the end of Execute, so the log is
                        // cleared here explicitly after the failure has been reported in a message
                        // box.
                        ExtApp.thisApp.sl = null;
                        ProjectData.ClearProjectError();
                        return;
                    }

                    // With no item produced, the solve stops here. The failure is only recorded on
                    // the log, with no message box, and the return leaves the log assigned.
                    var docInfo = solveItemList.FirstOrDefault();
                    if (docInfo is null)
                    {
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "No document information available"));
                        return;
                    }
                    // IgnoreWarningsWithoutResolutions takes the project setting only for the
                    // duration of the preview solve. It is set back to false after the transaction
                    // group is rolled back.
                    ExtApp.thisApp.RollBackFailures = false;
                    ExtApp.thisApp.IgnoreWarningsWithoutResolutions = settings.IgnoreWarningsWithoutResolutions;

                    // The active view and the ids of all open views are captured before the solve.
                    // Afterwards the original view is reactivated and any view opened during the
                    // preview is closed again.
                    var activeView = doc.ActiveView;
                    var openDocViews = new List<ElementId>();
                    foreach (UIView openView in uiDoc.GetOpenUIViews())
                        openDocViews.Add(openView.ViewId);

                    // Get all Revit links in this model
                    var revitLinksSource = ProjectTools.GetRevitLinks(doc, null);
                    var revitLinks = new ObservableCollection<RevitLinkModel>(revitLinksSource);
                    var linkedFileOptions = OptionTools.GetLinkedFileOptions(doc, null, null);

                    // Every transaction that SolveProject or the scope-box solve commits inside
                    // this group is undone by tg.RollBack after the preview dialog closes. The
                    // window therefore shows the solved state while the document on disk and in
                    // memory reverts.
                    using (TransactionGroup tg = new TransactionGroup(doc, "Preview Solve"))
                    {
                        tg.Start();
                        // ALWAYS is appended to the handler's OptSels, and MIRROR as well when
                        // Mirror is set, so option rules that test those codes pass during the
                        // preview. Both entries remain in OptSels after the preview, because the
                        // list is a handler field.
                        OptSels.Add(new OptSel("ALWAYS", "Always", false));

                        if (Mirror) OptSels.Add(new OptSel("MIRROR", "", false));

                        // The primary solve view comes from a project setting stored in extensible
                        // storage and is made active before solving, so the solve starts from that
                        // view rather than from whatever view the user had open.
                        var primaryOptionPrimaryViewId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema());
                        uiApp.ActiveUIDocument.ActiveView = (View)doc.GetElement(primaryOptionPrimaryViewId);

                        // With no scope-box options, the whole project is solved in one call whose
                        // ninth argument is true. That argument is false in the branches that save
                        // a solved copy. Errors are shown and logged, but the preview window still
                        // opens afterwards.
                        if (ScopeBoxOpts is null)
                        {
                            try
                            {
                                SolveTools.SolveProject(doc, lspecFile, OptSels, Mirror, false, null, null, null, true, false, null, app, docInfo);
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                var error = ex;
                                MessageBox.Show("An error occurred while executing Preview Solve. The error has been logged for further investigation.");
                                Logger.LogWarning(error);
                                ProjectData.ClearProjectError();
                            }
                        }
                        else
                        {
                            // selectedViews collects the views that SolveTrueScopeBoxOptions adds.
                            // The current selection is cleared first and replaced with these views
                            // once the transaction has finished.
                            var selectedViews = new List<ElementId>();
                            uiDoc.Selection.SetElementIds(new List<ElementId>());
                            using (Transaction trans = new Transaction(doc, "Solve Scope Boxes"))
                            {
                                try
                                {
                                    trans.Start();
                                    var falseScopes = new List<ScopeBoxOpt>();
                                    var trueScopes = new List<ScopeBoxOpt>();

                                    // Splits the scope-box options by their conditions: an option
                                    // counts as true when at least one condition's rule passes
                                    // against OptSels. For example, conditions with rules R1 and
                                    // R2, where only R2 passes, put the option in trueScopes. An
                                    // option with no conditions always lands in falseScopes.
                                    foreach (var sso in ScopeBoxOpts)
                                    {
                                        var cond = sso.Conditions.Where(sboc => OptionRule.SolveRule(OptSels, sboc.Rule));
                                        if (cond.Count() > 0)
                                            trueScopes.Add(sso);
                                        else
                                            falseScopes.Add(sso);
                                    }
                                    // Existing option labels and master set views are removed
                                    // before any scope box is solved, so the solve starts without
                                    // labels and views left from an earlier solve.
                                    OptionLabelTools.DeleteAllOptionLabels(doc, null);
                                    ProjectTools.DeleteMasterSetViews(doc, true);

                                    // False scope boxes are solved in two passes. After the
                                    // primary pass, any scope box whose element has become invalid
                                    // (deleted) is dropped, and the element lists of the remaining
                                    // boxes are reset before the second pass. The true list is
                                    // pruned the same way, but only when false scopes existed.
                                    if (falseScopes.Count > 0)
                                    {
                                        SolveTools.SolvePrimaryFalseScopeBoxOptions(doc, OptSels, falseScopes);
                                        foreach (var sBox in falseScopes.ToList())
                                        {
                                            if (!sBox.ScopeBox.IsValidObject)
                                                falseScopes.Remove(sBox);
                                            else
                                                sBox.Elems = new List<Element>();
                                        }
                                        SolveTools.SolveFalseScopeBoxOptions(doc, OptSels, falseScopes, null);
                                        foreach (var sBox in trueScopes.ToList())
                                        {
                                            if (!sBox.ScopeBox.IsValidObject)
                                                trueScopes.Remove(sBox);
                                            else
                                                sBox.Elems = new List<Element>();
                                        }
                                    }

                                    // True scope boxes are solved last, after the false ones have
                                    // removed or reset elements, and the views they produce are
                                    // added to selectedViews.
                                    if (trueScopes.Count > 0)
                                        SolveTools.SolveTrueScopeBoxOptions(doc, OptSels, trueScopes, selectedViews, false);

                                    // Commit is only reached when every solve step succeeded.
                                    // After an exception, the started transaction is disposed
                                    // without a commit, which in Revit rolls it back. The failure
                                    // is then recorded on the log while the preview still opens.
                                    trans.Commit();
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var exception = ex;
                                    ExtApp.thisApp.sl.Failed = true;
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception.StackTrace, "Error solving project : " + exception.Message));
                                    Logger.LogError("Execute", exception);
                                    ProjectData.ClearProjectError();
                                }
                            }

                            uiDoc.Selection.SetElementIds(selectedViews);
                        }

                        // The view that was active before the preview is reactivated. A failure,
                        // for example when the view can no longer be activated, is only logged and
                        // does not stop the preview.
                        try
                        {
                            uiApp.ActiveUIDocument.ActiveView = activeView;
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            Exception exception2 = ex;
                            Logger.LogWarning(exception2);
                            ProjectData.ClearProjectError();
                        }
                        // The open views are copied with ToList before any of them is closed. A
                        // view is closed only when it is not the active view and its id was not
                        // among the views open before the preview.
                        foreach (UIView openView in uiApp.ActiveUIDocument.GetOpenUIViews().ToList())
                        {
                            if (openView.ViewId != doc.ActiveView.Id)
                            {
                                var foundDocPreviewView = openDocViews.Where(vId => vId == openView.ViewId);
                                if (foundDocPreviewView.Count() < 1)
                                    openView.Close();
                            }
                        }
                        // The elapsed time is the current time minus StartTime, so a run that
                        // started 150 seconds ago records 150 seconds. StartTime is then reset to
                        // DateTime.MinValue and IsSolving cleared, which ends the progress
                        // display's running state.
                        SolveProjectProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveProjectProgress.StartTime);
                        SolveProjectProgress.StartTime = DateTime.MinValue;
                        SolveProjectProgress.IsSolving = false;

                        // The preview writes no file, so SolvedFilePath is recorded as "N/A". The
                        // remaining fields copy the current options and flags, and the entry is
                        // appended to SolveHistory.xml in the project folder.
                        var solveLog = ExtApp.thisApp.sl;
                        solveLog.ProjectFileName = Path.GetFileNameWithoutExtension(doc.PathName);
                        solveLog.SolvedFilePath = "N/A";
                        solveLog.User = Environment.UserName;
                        solveLog.SelectedOptions = new ObservableCollection<OptSel>(OptSels);
                        solveLog.ExportFBX = ExportFBX;
                        solveLog.ExportIFC = ExportIFC;
                        solveLog.ExportXray = ExportXray;
                        solveLog.Mirror = Mirror;
                        solveLog.ExecuteRoutines = ExecRoutines;
                        solveLog.UpdateSolveHistory(projectDir.FullName + "\\SolveHistory.xml");

                        // The preview window is owned by Revit's main window through
                        // WindowInteropHelper, so it stays on top of Revit. ShowDialog blocks
                        // until the user closes it, and only then does RollBack discard the solved
                        // state the window was showing.
                        var previewSolveWindow = new PreviewSolvedProject(lspecFile, doc, doc.ActiveView, OptSels);
                        var windowInteropHelper = new System.Windows.Interop.WindowInteropHelper(previewSolveWindow);
                        windowInteropHelper.Owner = uiApp.MainWindowHandle;
                        previewSolveWindow.ShowDialog();
                        tg.RollBack();
                    }
                    // Runs after the using block has disposed the rolled-back group. It restores
                    // normal warning handling and closes the preview progress display.
                    ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                    SolveProjectProgress.Close();
                }
                else if (request == SolveRequest.SolveInPlace)
                {
                    try
                    {
                        // Passes the active document itself, together with OptSels and the 3D/plan
                        // view flags, to SolveInPlace; no copy of the model is made in this
                        // branch. MarkBadGroups runs only when the solve returned without an
                        // exception.
                        ExtApp.thisApp.RollBackFailures = false;
                        // The solve-in-place modes suppress all warnings while they run and turn
                        // suppression off again afterwards, also when an exception is thrown.
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
                        ExtApp.thisApp.IgnoreWarnings = true;
                        SolveTools.SolveInPlace(uiApp, doc, lspecFile, OptSels, ThreeD, ThreeDActiveView, ThreeDSelViews, ThreeDAndPlans, ViewPlans, currentDocumentFullPath);
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                        ExtApp.thisApp.IgnoreWarnings = false;
                        // The progress display gets its elapsed time only on success. The catch
                        // below resets StartTime and IsSolving but leaves ElapsedTime unchanged.
                        SolveInPlaceProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveInPlaceProgress.StartTime);
                        SolveInPlaceProgress.StartTime = DateTime.MinValue;
                        SolveInPlaceProgress.IsSolving = false;
                        MarkBadGroups(doc);
                    }
                    catch (Exception ex)
                    {
                        // The catch clears both warning flags and the progress state, then shows a
                        // generic message. The exception detail goes only to the log, and
                        // MarkBadGroups is skipped.
                        ProjectData.SetProjectError(ex);
                        var error = ex;
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                        ExtApp.thisApp.IgnoreWarnings = false;
                        SolveInPlaceProgress.StartTime = DateTime.MinValue;
                        SolveInPlaceProgress.IsSolving = false;
                        MessageBox.Show("An error occurred while executing Solve In Place. The error has been logged for further investigation.");
                        Logger.LogWarning(error);
                        ProjectData.ClearProjectError();
                    }
                }
                else if (request == SolveRequest.SolveInPlacePartial)
                {
                    try
                    {
                        // Same pattern as solve in place, but driven by SelElems instead of
                        // OptSels and reported through its own progress object.
                        ExtApp.thisApp.RollBackFailures = false;
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
                        ExtApp.thisApp.IgnoreWarnings = true;
                        SolveTools.SolveInPlacePartial(uiApp, doc, lspecFile, SelElems, ThreeD, ThreeDActiveView, ThreeDSelViews, ThreeDAndPlans, ViewPlans, currentDocumentFullPath);
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                        ExtApp.thisApp.IgnoreWarnings = false;
                        SolveInPlaceProgressPartial.ElapsedTime = DateAndTime.Now.Subtract(SolveInPlaceProgressPartial.StartTime);
                        SolveInPlaceProgressPartial.StartTime = DateTime.MinValue;
                        SolveInPlaceProgressPartial.IsSolving = false;
                        MarkBadGroups(doc);
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        var error = ex;
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                        ExtApp.thisApp.IgnoreWarnings = false;
                        SolveInPlaceProgressPartial.StartTime = DateTime.MinValue;
                        SolveInPlaceProgressPartial.IsSolving = false;
                        MessageBox.Show("An error occurred while executing Solve In Place Partial. The error has been logged for further investigation.");
                        Logger.LogWarning(error);
                        ProjectData.ClearProjectError();
                    }
                }
                else if (request == SolveRequest.ReverseSolve)
                {
                    try
                    {
                        // Reverse solve takes neither option selections nor a selection of
                        // elements, and MarkBadGroups is not run afterwards. The warning flags are
                        // raised and cleared as in the in-place modes.
                        ExtApp.thisApp.RollBackFailures = false;
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
                        ExtApp.thisApp.IgnoreWarnings = true;
                        SolveTools.ReverseSolveInPlace(uiApp, doc, currentDocumentFullPath);
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                        ExtApp.thisApp.IgnoreWarnings = false;
                        ReverseSolveInPlaceProgress.ElapsedTime = DateAndTime.Now.Subtract(ReverseSolveInPlaceProgress.StartTime);
                        ReverseSolveInPlaceProgress.StartTime = DateTime.MinValue;
                        ReverseSolveInPlaceProgress.IsSolving = false;
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        var error = ex;
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                        ExtApp.thisApp.IgnoreWarnings = false;
                        ReverseSolveInPlaceProgress.StartTime = DateTime.MinValue;
                        ReverseSolveInPlaceProgress.IsSolving = false;
                        MessageBox.Show("An error occurred while executing Reverse Solve. The error has been logged for further investigation.");
                        Logger.LogWarning(error);
                        ProjectData.ClearProjectError();
                    }
                }
                else if (request == SolveRequest.SolveActiveProject)
                {
                    // Solves a copy of the active project at SolveFilePath and leaves the open
                    // source model unchanged. The order below is: prepare the source, unload the
                    // source's links, open the copy, repoint the copy's links, solve, export,
                    // save, reload the source's links, then handle cloud upload and clean up.
                    var solveItemList = new List<SolveItems>();
                    ExtApp.thisApp.sl = new SolveLog(request);
                    try
                    {
                        // The preparation runs on the open source document, not on the copy, and
                        // its first result is passed later as document information for the solve
                        // of the copy.
                        ProcessProjectFile(null, doc, app, ref solveItemList);
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        Exception e = ex;
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(e.StackTrace, "An error occurred while preparing the model"));
                        Logger.LogDebug("Failed to prepare model. Exception: " + e.Message);
                        Logger.LogWarning(e);
                        MessageBox.Show("An error occurred while preparing the model: " + e.Message + "\r\n\r\n", "GarbeRen - Solve Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                        ExtApp.thisApp.sl = null;
                        ProjectData.ClearProjectError();
                        return;
                    }
                    var docInfo = solveItemList.FirstOrDefault();
                    if (docInfo is null)
                    {
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "No document information available"));
                        return;
                    }

                    // The solved category folder under the project directory. Links in the solved
                    // copy are repointed into it, and for authenticated cloud models the export
                    // location is built in it.
                    var unusedBackupFolders = new DirectoryInfo(projectDir.FullName + "\\" + GarbeRenDefaults.SolvedCategory);

                    // Every top-level external link in the source is unloaded before the copy is
                    // opened. The same collector is iterated again after saving, to reload the
                    // links that are still unloaded.
                    var linkTypes = new FilteredElementCollector(doc);
                    linkTypes.OfClass(typeof(RevitLinkType));
                    foreach (RevitLinkType rv in linkTypes)
                    {
                        if (rv.IsExternalFileReference() && !rv.IsNestedLink)
                            rv.Unload(null);
                    }
                    // The raw id value is kept instead of the View, because the view is looked up
                    // again in solvedDoc by the same number after solving.
                    var origActiveViewId = doc.ActiveView.Id.Value;
                    Document solvedDoc = null;
                    // Cloud or workshared sources open the copy through OpenAndDetachIfWorkshared.
                    // A user cancel is only logged, while other errors are also shown. Either way
                    // solvedDoc stays null and the check below ends the solve.
                    if (doc.IsModelInCloud || doc.IsWorkshared)
                    {
                        try
                        {
                            solvedDoc = SolveTools.OpenAndDetachIfWorkshared(app, SolveFilePath, doc.IsModelInCloud);
                        }
                        catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var oce = ex;
                            Logger.LogWarning("User canceled the operation while opening the solved model. Exception: " + oce.Message);
                            ProjectData.ClearProjectError();
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var error2 = ex;
                            MessageBox.Show("An error occurred while opening the solved model. The error has been logged for further investigation.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                            Logger.LogWarning(error2);
                            ProjectData.ClearProjectError();
                        }
                    }
                    else
                    {
                        // A local, non-workshared source opens the copy through
                        // SafelyOpenAndActivateSolveDocument, which can return null; solvedDoc is
                        // only set when it does not.
                        var curUiDoc = SolveTools.SafelyOpenAndActivateSolveDocument(app, SolveFilePath, false);
                        if (curUiDoc is not null)
                            solvedDoc = curUiDoc.Document;
                    }

                    // With no solved document, the failure is recorded and Execute returns here.
                    // This return skips the reset of ExtApp.thisApp.sl at the end of the method.
                    if (solvedDoc is null)
                    {
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Failed to open the solved model: " + SolveFilePath));
                        Logger.LogWarning(string.Format("Failed to open solved model '{0}'. Aborting solve.", SolveFilePath));
                        return;
                    }

                    // Only non-workshared copies record a backup folder name, built from the
                    // document title. A title of "Tower" gives "Tower_backup".
                    if (!solvedDoc.IsWorkshared)
                        foldersContainOriginalNameAndBackUp.Add(solvedDoc.Title + "_backup");

                    // Repoints each absolute top-level link in the copy into the solved folder. A
                    // link named "Site.rvt" whose path lacks SolvedExtension + ".rvt" is loaded
                    // from "<solved folder>\Site" + SolvedExtension + ".rvt". A path that already
                    // has it uses the link name unchanged. Links with non-absolute paths are left
                    // alone, and a failed load is only logged.
                    foreach (RevitLinkType rv in new FilteredElementCollector(solvedDoc).OfClass(typeof(RevitLinkType)))
                    {
                        if (rv.IsExternalFileReference() && !rv.IsNestedLink)
                        {
                            var extRef = rv.GetExternalFileReference();
                            if (extRef.PathType == PathType.Absolute)
                            {
                                var absoluteLinkPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(extRef.GetAbsolutePath());

                                var newRelLinkTo = "";
                                if (absoluteLinkPath.Contains(GarbeRenDefaults.SolvedExtension + ".rvt"))
                                    newRelLinkTo = unusedBackupFolders.FullName + "\\" + rv.Name;
                                else
                                    newRelLinkTo = unusedBackupFolders.FullName + "\\" + rv.Name.Replace(".rvt", GarbeRenDefaults.SolvedExtension + ".rvt");
                                try
                                {
                                    rv.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(newRelLinkTo), null);
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    Exception exception2 = ex;
                                    Logger.LogWarning(exception2);
                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                    }

                    // IgnoreWarningsWithoutResolutions follows the project setting only while the
                    // solve, mirror and routines run; it is cleared right after them.
                    ExtApp.thisApp.RollBackFailures = false;
                    ExtApp.thisApp.IgnoreWarningsWithoutResolutions = settings.IgnoreWarningsWithoutResolutions;

                    // The copy is solved with the current OptSels and ExecRoutines, and with the
                    // ninth argument false, unlike the preview. docInfo is the item prepared from
                    // the source document.
                    SolveTools.SolveProject(solvedDoc, lspecFile, OptSels, Mirror, ExecRoutines, null, null, null, false, false, null, app, docInfo);
                    // The mirror process is awaited. If it does not finish synchronously, the rest
                    // of this branch runs as a continuation after control has returned to Revit.
                    if (Mirror)
                    {
                        await SolveTools.Exec_MirrorProcess(solvedDoc, uiApp, lspecFile);
                    }
                    // Post-solve routines run after the mirror step, so they act on the mirrored
                    // model when Mirror is set.
                    if (ExecRoutines)
                        SolveTools.Exec_SolveRoutinePhase_PostSolve_PostMirror(lspecFile, solvedDoc, OptSels);
                    ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;

                    // Export 3D if marked True
                    var solvedUiDoc = new UIDocument(solvedDoc);
                    var solvedDocFileInfo = new FileInfo(SolveFilePath);
                    var cloudModelSolvedDocFileInfo = new FileInfo(SolveFilePath);
                    if (doc.IsModelInCloud && isAPSAuthenticated)
                        cloudModelSolvedDocFileInfo = new FileInfo(unusedBackupFolders.FullName + "\\" + solvedDoc.Title + ".rvt");
                    try
                    {
                        // The export is written next to cloudModelSolvedDocFileInfo and named
                        // after the solved document's file. A solved document at "...\Tower.rvt"
                        // produces "<export folder>\Tower.xml". A failure is recorded on the log
                        // without marking the solve failed.
                        if (ExportXray)
                        {
                            if (SettingTools.IsXrayInstalled())
                            {
                                var xrayDoc = solvedUiDoc.Document;
                                SolveTools.XrayCollect(xrayDoc, cloudModelSolvedDocFileInfo.DirectoryName + "\\" + Path.GetFileNameWithoutExtension(xrayDoc.PathName) + ".xml", null, settings);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        var exception3 = ex;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception3.StackTrace, "Error exporting Pipeline Connect : " + exception3.Message));
                        Logger.LogWarning(exception3);
                        ProjectData.ClearProjectError();
                    }
                    // FBX and IFC exports run here only when the source is not an authenticated
                    // cloud model. For authenticated cloud models this branch does not export them
                    // itself, and their files are handed to the APS upload steps below.
                    var exportFilesToApsLocation = doc.IsModelInCloud && isAPSAuthenticated;
                    if (!exportFilesToApsLocation)
                    {
                        if (ExportFBX)
                            SolveTools.ExportFBXViews(solvedUiDoc.Document, cloudModelSolvedDocFileInfo);
                        if (ExportIFC)
                            SolveTools.ExportIFCViews(solvedUiDoc.Document, cloudModelSolvedDocFileInfo);
                    }
                    try
                    {
                        // The view active before the solve is reactivated in the solved document
                        // by its id number. If the id does not resolve there, the error is only
                        // logged.
                        uiApp.ActiveUIDocument.ActiveView = (View)solvedDoc.GetElement(new ElementId(origActiveViewId));
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        var exception4 = ex;
                        Logger.LogWarning(exception4);
                        ProjectData.ClearProjectError();
                    }
                    // After the view has been restored, every other open view of the active UI
                    // document is closed, leaving only the restored view open.
                    var solveActiveView = uiApp.ActiveUIDocument.ActiveView;
                    var docOtherOpenUIViews = uiApp.ActiveUIDocument.GetOpenUIViews();
                    foreach (var docView in docOtherOpenUIViews)
                    {
                        if (docView.ViewId != solveActiveView.Id)
                            docView.Close();
                    }
                    try
                    {
                        try
                        {
                            // Workshared or cloud copies are written with SaveAs, overwriting
                            // SolveFilePath, while a local copy is saved in place. This inner
                            // catch only records a message; the outer catch below is what marks
                            // the solve failed.
                            if (solvedDoc.IsWorkshared || doc.IsModelInCloud)
                            {
                                SaveAsOptions saveAsOptions = new SaveAsOptions();
                                saveAsOptions.OverwriteExistingFile = true;
                                solvedDoc.SaveAs(SolveFilePath, saveAsOptions);
                            }
                            else
                            {
                                solvedDoc.Save();
                            }
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var exception5 = ex;
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception5.StackTrace, "An error occurred while saving the solved model"));
                            Logger.LogDebug("Failed to save document. Exception: " + exception5.Message);
                            Logger.LogWarning(exception5);
                            ProjectData.ClearProjectError();
                        }
                        // A workshared copy is closed after saving, and its active view's UniqueId
                        // is read first because the document cannot be queried after closing.
                        // Without an APS token, the saved file is reopened and the matching view
                        // activated again.
                        if (solvedDoc.IsWorkshared)
                        {
                            var refreshActiveViewId = solvedDoc.ActiveView.UniqueId;
                            try
                            {
                                SolveTools.CloseCurrentDocument(app, doc, solvedDoc, false);
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                var exception6 = ex;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception6.StackTrace, "An error occurred while closing the solved model"));
                                Logger.LogDebug("Failed to close model. Exception: " + exception6.Message);
                                Logger.LogWarning(exception6);
                                ProjectData.ClearProjectError();
                            }
                            if (!isAPSAuthenticated)
                            {
                                var solvedDocReloaded = SolveTools.SafelyOpenAndActivateSolveDocument(app, SolveFilePath, doc.IsModelInCloud);
                                if (solvedDocReloaded is not null)
                                    solvedDoc = solvedDocReloaded.Document;
                                else
                                    Logger.LogWarning(string.Format("Failed to reopen solved model '{0}' after workshared close-reopen cycle. The solved file has been saved successfully.", SolveFilePath));
                                ActivateMatchingView(solvedDocReloaded, refreshActiveViewId);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        var saveException = ex;
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(saveException.StackTrace, "Error saving solved project: " + saveException.Message));
                        if (Logger.IsRevitApiContextException(saveException))
                            Logger.LogWarning(saveException);
                        else
                            Logger.LogError("Execute", saveException);
                        ProjectData.ClearProjectError();
                    }
                    // Reloads the source links unloaded at the start of this branch. Only those
                    // whose status is still Unloaded are reloaded, and each failure is logged
                    // without stopping the loop.
                    foreach (RevitLinkType rv in linkTypes)
                    {
                        if (rv.IsExternalFileReference() && !rv.IsNestedLink)
                        {
                            if (rv.GetExternalFileReference().GetLinkedFileStatus() == LinkedFileStatus.Unloaded)
                            {
                                try
                                {
                                    rv.Reload();
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var exception4 = ex;
                                    Logger.LogWarning(exception4);
                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                    }

                    // A cloud source without a token and any authenticated run both queue a
                    // SolveRevitItem. In the unauthenticated case an item is dequeued at once and
                    // written to a file instead of staying in the queue. Authenticated runs with a
                    // version limit add this file's cleanup folder id, once per distinct id.
                    var currentProjectExportsFilesToApsLocation = doc.IsModelInCloud && !isAPSAuthenticated;

                    if (currentProjectExportsFilesToApsLocation || isAPSAuthenticated)
                    {
                        var solveRevitItem = new SolveRevitItem(request, lspecFile, cloudModelSolvedDocFileInfo, solvedDocFileInfo, Mirror, ExportFBX, ExportIFC);
                        APSTools.CloudModelUploadList.Enqueue(solveRevitItem);
                        if (currentProjectExportsFilesToApsLocation)
                        {
                            var uploadList = APSTools.CloudModelUploadList.Dequeue();
                            uploadList.SerializeObjectToFile();
                        }
                        if (isAPSAuthenticated && enableVersionLimit)
                        {
                            var cleanupFolderId = SolveTools.GetCleanupFolderId(lspecFile, solvedDocFileInfo);
                            if (!cleanupFolderIds.Contains(cleanupFolderId))
                                cleanupFolderIds.Add(cleanupFolderId);
                        }
                    }
                    // With a token, the queued cloud models are exported, non-Revit outputs are
                    // uploaded (including the export files when ExportXray is set and the exporter
                    // is installed), and version-limit cleanup runs on the folder ids collected.
                    // That list is empty when the version limit is off.
                    if (isAPSAuthenticated)
                    {
                        // Export CloudModels and Solved Files into APS OSS temp1 folder
                        SolveTools.ExportSolvedCloudModel(lspecFile, app, doc, null, false, null);
                        var performXrayExport_Opt1 = ExportXray && SettingTools.IsXrayInstalled();
                        SolveTools.UploadNonRevitFiles(app, lspecFile, projectDir, true, null, performXrayExport_Opt1);
                        SolveTools.PerformVersionLimitCleanup(lspecFile, cleanupFolderIds);
                    }

                    // IsSolving is cleared before the elapsed time is computed; StartTime is reset
                    // to DateTime.MinValue after the subtraction, so the duration uses the real
                    // start.
                    SolveProjectProgress.IsSolving = false;
                    SolveProjectProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveProjectProgress.StartTime);
                    SolveProjectProgress.StartTime = DateTime.MinValue;

                    // The recorded backup folder names and the current subfolders of the solved
                    // file's directory go to DeleteUnusedBackupFolders. The solve log names the
                    // source file without its extension.
                    var backupFolders = solvedDocFileInfo.Directory.GetDirectories();
                    SolveTools.DeleteUnusedBackupFolders(foldersContainOriginalNameAndBackUp, backupFolders, ExtApp.thisApp.sl);
                    SolveTools.WriteSolveLog(projectDir, null, new RevitProjectFile { FileName = Path.GetFileNameWithoutExtension(doc.PathName) }, solvedDocFileInfo, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines);

                    // Final check to ensure documents do not exist in the solved directory
                    var prevFiles = solvedDocFileInfo.Directory.GetFiles("*" + GarbeRenDefaults.SolvedExtension + ".*.rvt");
                    for (int k = 0; k < prevFiles.Length; k++)
                    {
                        FileInfo prevFile = prevFiles[k];
                        try
                        {
                            prevFile.Delete();
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var exception7 = ex;
                            Logger.LogWarning(exception7);
                            ProjectData.ClearProjectError();
                        }
                    }
                }
                else if (request == SolveRequest.SolveMultiFamily)
                {
#pragma warning disable CA1416 // Validate platform compatibility — GarbeRen targets Windows-only Revit hosts
                    // Builds one MultiFamilyUnit per unit, either by reusing a previously solved
                    // file or by solving the unit. The collected list then feeds the strip-drawing
                    // assembly. The export flags are handler fields, so each unit's settings
                    // overwrite them, and the last unit's values remain after the loop.
                    var units = new List<MultiFamilyUnit>();

                    for (int i = 0; i < Units.Count; i++)
                    {
                        var familyUnitHandler = Units[i];

                        ExportXray = familyUnitHandler.IsConnect;
                        ExportFBX = familyUnitHandler.IsFBX;
                        ExportIFC = familyUnitHandler.IsIFC;

                        // A reused unit skips solving: the chosen project file is copied into the
                        // job folder and then only opened, measured and closed to fill in the
                        // unit's path and width.
                        if (familyUnitHandler.IsUsePreviouslySolvedProject)
                        {
                            // Use previously solved project without re-solving.
                            var multiFamilyUnit = new MultiFamilyUnit();
                            // The unit file name is the unit title with UnitSettingsSuffix
                            // removed, plus ".rvt". A title of "A1" followed by the suffix gives
                            // "A1.rvt" in "<JobLocation>\<JobName>", and the folder is created if
                            // it does not exist.
                            multiFamilyUnit.UnitName = familyUnitHandler.UnitTitle.Replace(UnitSettingsSuffix, "") + ".rvt";

                            var projectPath = System.IO.Path.Combine(GeneralInfo.JobLocation,
                                                                     GeneralInfo.JobName);
                            if (!System.IO.Directory.Exists(projectPath)) System.IO.Directory.CreateDirectory(projectPath);

                            var file = new FileInfo(familyUnitHandler.ProjectFile);
                            try
                            {
                                // The copy overwrites an existing file of that name and clears the
                                // read-only attribute. A copy failure is only logged, and the open
                                // below is still attempted on the target path.
                                file.CopyTo(
                                    System.IO.Path.Combine(projectPath,
                                                           multiFamilyUnit.UnitName), true);
                                FileTools.ClearReadOnlyAttribute(
                                    System.IO.Path.Combine(projectPath, multiFamilyUnit.UnitName));
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                var exception8 = ex;
                                Logger.LogWarning(exception8);
                                ProjectData.ClearProjectError();
                            }

                            // SolveFilePath is a handler field, so it is overwritten for each
                            // reused unit and keeps the last unit's path after the loop.
                            SolveFilePath = System.IO.Path.Combine(projectPath, multiFamilyUnit.UnitName);

                            Document solvedDoc = null;
                            ExtApp.thisApp.RollBackFailures = false;
                            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
                            ExtApp.thisApp.IgnoreWarnings = true;

                            ExtApp.thisApp.sl = new SolveLog(request);
                            // Cloud or workshared documents open the copy through
                            // OpenAndDetachIfWorkshared with false as the cloud argument. Local
                            // ones use SafelyOpenAndActivateSolveDocument. A cancel or an error
                            // leaves solvedDoc null.
                            if (doc.IsModelInCloud || doc.IsWorkshared)
                            {
                                try
                                {
                                    solvedDoc = SolveTools.OpenAndDetachIfWorkshared(app, SolveFilePath, false);
                                }
                                catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var exception9 = ex;
                                    Logger.LogWarning(
                                        "User canceled the operation while opening the solved model. Exception: " +
                                        exception9.Message);
                                    ProjectData.ClearProjectError();
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var exception10 = ex;
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(
                                        new FailureMessage(exception10.StackTrace,
                                                           "An error occurred while opening the solved model"));
                                    Logger.LogWarning(exception10);
                                    ProjectData.ClearProjectError();
                                }
                            }
                            else
                            {
                                var curUiDoc = SolveTools.SafelyOpenAndActivateSolveDocument(app, SolveFilePath, false);
                                if (curUiDoc is not null)
                                    solvedDoc = curUiDoc.Document;
                            }

                            // An unopened unit is skipped without being added to units and without
                            // advancing the progress. The assembly below then works with fewer
                            // units than Units.Count.
                            if (solvedDoc is null)
                            {
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Failed to open the solved model: " + SolveFilePath));
                                Logger.LogWarning(string.Format("Failed to open solved model '{0}'. Skipping unit.", SolveFilePath));
                                continue;
                            }
                            // UnitPath is the opened document's own path, and FindWidth reads the
                            // width from the model while it is still open, so both must happen
                            // before the close below.
                            multiFamilyUnit.UnitPath = solvedDoc.PathName;
                            MultiFamilyTools.FindWidth(solvedDoc, multiFamilyUnit);

                            try
                            {
                                SolveTools.CloseCurrentDocument(uiApp, doc, solvedDoc, false);
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                var exception11 = ex;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception11.StackTrace, "An error occurred while closing the solved model"));
                                Logger.LogDebug("Failed to close model. Exception: " + exception11.Message);
                                Logger.LogWarning(exception11);
                                ProjectData.ClearProjectError();
                            }

                            units.Add(multiFamilyUnit);
                        }
                        else
                        {
                            // The unit is solved through the shared context. The returned
                            // SaveAsCloudModel value replaces isAPSAuthenticated for the steps
                            // that follow, including the assembly. AbortSolve ends Execute
                            // entirely, and Skipped moves on to the next unit without advancing
                            // the progress.
                            var result = await SolveMultiFamilyUnit(familyUnitHandler, multiFamilyCtx, foldersContainOriginalNameAndBackUp, units);
                            isAPSAuthenticated = result.SaveAsCloudModel;
                            if (result.AbortSolve) return;
                            if (result.Skipped) continue;
                        }

                        UpdateSolveProgress(SolveMultiFamilyProgress);
                    }

                    // Assemble the strip drawing when auto assembly is switched on in the general settings.
                    if (GeneralInfo.IsAutoAssemble)
                    {
                        // Progress is reset to count units again for the assembly stage, with
                        // Units.Count as the maximum even when some units were skipped above.
                        SolveMultiFamilyProgress.Message = "Assembling units...";
                        SolveMultiFamilyProgress.CurrentValue = 0;
                        SolveMultiFamilyProgress.MaxValue = Units.Count;

                        // Copy the template so the master stays clean.
                        var assemblyTemplate = new System.IO.FileInfo(GeneralInfo.AssemblyTemplate);
                        // The template is copied into the job folder, overwriting an older copy,
                        // and the copy is what gets opened and assembled. A failed copy is only
                        // logged; the open then fails or finds an older copy, and a null document
                        // skips the assembly with a recorded message.
                        var projectPath = System.IO.Path.Combine(GeneralInfo.JobLocation, GeneralInfo.JobName);
                        if (!System.IO.Directory.Exists(projectPath)) System.IO.Directory.CreateDirectory(projectPath);
                        try
                        {
                            assemblyTemplate.CopyTo(System.IO.Path.Combine(projectPath, assemblyTemplate.Name), true);
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var exception12 = ex;
                            Logger.LogWarning(exception12);
                            ProjectData.ClearProjectError();
                        }
                        var assemblyFilePath = System.IO.Path.Combine(projectPath, assemblyTemplate.Name);

                        var assemblyUiDoc = SolveTools.SafelyOpenAndActivateSolveDocument(uiApp, assemblyFilePath, false);
                        if (assemblyUiDoc?.Document is null)
                        {
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Failed to open the assembly template: " + assemblyFilePath));
                            Logger.LogWarning(string.Format("Failed to open assembly template '{0}'. Skipping assembly.", assemblyFilePath));
                        }
                        else
                        {
                            var assemblyDoc = assemblyUiDoc.Document;
                            AssembleStripDrawing(assemblyDoc, assemblyFilePath, projectPath, units, multiFamilyCtx, isAPSAuthenticated);
                        }
                    }

                    // These final progress updates run whether or not auto-assembly ran. WakeUp is
                    // called after IsSolving and ElapsedTime are set, so the progress display
                    // picks up the finished state.
                    SolveMultiFamilyProgress.Message = "Finished assembling units.";
                    SolveMultiFamilyProgress.IsSolving = false;
                    SolveMultiFamilyProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveMultiFamilyProgress.StartTime);
                    SolveMultiFamilyProgress.WakeUp();

#pragma warning restore CA1416
                }
                else if (request == SolveRequest.EditMultiFamily)
                {
                    #region EditMultiFamily Solve
                    // The active document is the strip drawing being edited, and its path is the
                    // starting point for the relocation done before reassembly.
                    var doc2 = doc;
                    var assemblyPath = doc.PathName;

                    if (OriginalSolveData is null)
                        Logger.LogWarning(string.Format("{0}: An edit re-solve arrived with no original solve data, so every unit will be re-solved.", "SolveHandler"));
                    // DetectChanges returns one entry per unit, read by the same index as Units.
                    // With no original solve data the handler logs that every unit will be
                    // re-solved, and the loop below indexes unitChanges up to Units.Count - 1.
                    var unitChanges = MultiFamilyTools.DetectChanges(OriginalSolveData, Units.ToList(), GeneralInfo);

                    // Re-solve only the units whose solve settings changed; unchanged units are re-measured.
                    SolveMultiFamilyProgress.Message = "Analyzing changes...";
                    SolveMultiFamilyProgress.MaxValue = Units.Count;
                    SolveMultiFamilyProgress.CurrentValue = 0;
                    SolveMultiFamilyProgress.StartTime = DateAndTime.Now;
                    var units = new List<MultiFamilyUnit>();
                    bool editAbandoned = false;
                    bool stripLinksUnloaded = false;
                    for (int i = 0; i < Units.Count; i++)
                    {
#pragma warning disable CA1416 // Validate platform compatibility — GarbeRen targets Windows-only Revit hosts
                        var familyUnitHandler = Units[i];
                        var unitChange = unitChanges[i];

                        ExportXray = familyUnitHandler.IsConnect;
                        ExportFBX = familyUnitHandler.IsFBX;
                        ExportIFC = familyUnitHandler.IsIFC;

                        // Where the solve wrote this unit previously.
                        var previousSolvedPath = string.Empty;
                        // The previous solved path is taken from the original data only when that
                        // data has an entry at the same index. Otherwise it stays empty, and an
                        // empty path counts as missing in the check below.
                        if (OriginalSolveData is not null && OriginalSolveData.Units is not null && i < OriginalSolveData.Units.Count)
                            previousSolvedPath = OriginalSolveData.Units[i].SolvedUnitPath;

                        // A unit that reported no change but whose solved model is missing is re-solved.
                        if (!unitChange.NeedsResolve && (string.IsNullOrWhiteSpace(previousSolvedPath) || !File.Exists(previousSolvedPath)))
                        {
                            Logger.LogWarning(string.Format("{0}: '{1}' reported no changes but its solved model is missing, re-solving it. Path: {2}",
                                "SolveHandler", familyUnitHandler.UnitTitle, previousSolvedPath));
                            unitChange.NeedsResolve = true;
                        }

                        if (unitChange.NeedsResolve)
                        {
                            SolveMultiFamilyProgress.Message = string.Format("Re-solving {0}...", familyUnitHandler.UnitTitle);
                            // Release the strip links before the first re-solve.
                            if (!stripLinksUnloaded)
                            {
                                UnloadStripLinks(doc2);
                                stripLinksUnloaded = true;
                            }
                            // Any unit that cannot be re-solved, whether skipped or aborted,
                            // abandons the whole edit. The loop stops and the strip drawing is
                            // neither relocated nor reassembled.
                            var result = await SolveMultiFamilyUnit(familyUnitHandler, multiFamilyCtx, foldersContainOriginalNameAndBackUp, units);
                            isAPSAuthenticated = result.SaveAsCloudModel;
                            if (result.Skipped || result.AbortSolve)
                            {
                                Logger.LogWarning(string.Format("{0}: Could not re-solve '{1}', abandoning the edit. The drawing was not saved.", "SolveHandler", familyUnitHandler.UnitTitle));
                                editAbandoned = true;
                                break;
                            }
                        }
                        else
                        {
                            SolveMultiFamilyProgress.Message = string.Format("Measuring {0}...", familyUnitHandler.UnitTitle);
                            // Keep the solved file and only measure it again.
                            var solvedMatch = FindOpenDocument(app, previousSolvedPath);
                            bool openedTransiently = false;
                            if (solvedMatch is null)
                            {
                                var solvedUiDoc = SolveTools.SafelyOpenAndActivateSolveDocument(app, previousSolvedPath, false);
                                if (solvedUiDoc?.Document is null)
                                {
                                    Logger.LogWarning(string.Format("{0}: Failed to open the solved model for '{1}', abandoning the edit. The drawing was not saved. Path: {2}",
                                        "SolveHandler", familyUnitHandler.UnitTitle, previousSolvedPath));
                                    editAbandoned = true;
                                    break;
                                }
                                solvedMatch = solvedUiDoc.Document;
                                openedTransiently = true;
                            }

                            // The unit keeps its previous solved path and is only measured again
                            // with FindWidth. Its name is the unit title without
                            // UnitSettingsSuffix.
                            var multiFamilyUnit = new MultiFamilyUnit();
                            multiFamilyUnit.UnitName = familyUnitHandler.UnitTitle.Replace(UnitSettingsSuffix, "");
                            multiFamilyUnit.UnitPath = previousSolvedPath;
                            MultiFamilyTools.FindWidth(solvedMatch, multiFamilyUnit);
                            units.Add(multiFamilyUnit);

                            if (openedTransiently)
                            {
                                try
                                {
                                    SolveTools.CloseCurrentDocument(app, doc, solvedMatch, false);
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var exception10 = ex;
                                    Logger.LogDebug("Failed to close model. Exception: " + exception10.Message);
                                    Logger.LogWarning(exception10);
                                    ProjectData.ClearProjectError();
                                }
                            }
                        }

                        UpdateSolveProgress(SolveMultiFamilyProgress);
                    }

                    // Every unit must have produced an entry before the drawing is updated. For
                    // example, with four units in Units and only three added to units, the edit is
                    // abandoned even though no step reported a failure.
                    if (!editAbandoned && units.Count != Units.Count)
                    {
                        Logger.LogWarning(string.Format("{0}: Prepared {1} of {2} units, abandoning the edit. The drawing was not saved.",
                            "SolveHandler", units.Count, Units.Count));
                        editAbandoned = true;
                    }

                    if (!editAbandoned)
                    {
                        SolveMultiFamilyProgress.Message = "Updating strip drawing...";
                        SolveMultiFamilyProgress.CurrentValue = 0;
                        SolveMultiFamilyProgress.MaxValue = Units.Count;

                        // A fresh log is started only when the edit goes ahead.
                        // RelocateStripDrawing returns the path the drawing is assembled at, and
                        // that path's directory becomes the project folder passed to
                        // AssembleStripDrawing.
                        ExtApp.thisApp.sl = new SolveLog(request);

                        // Relocate the strip drawing before assembling it.
                        assemblyPath = RelocateStripDrawing(doc2, assemblyPath);
                        var projectPath = new FileInfo(assemblyPath).Directory.FullName;
                        AssembleStripDrawing(doc2, assemblyPath, projectPath, units, multiFamilyCtx, isAPSAuthenticated);
                    }
                    // On an abandoned edit the progress message tells the user to close the
                    // drawing without saving, because the strip links may have been unloaded and
                    // nothing was saved.
                    SolveMultiFamilyProgress.Message = editAbandoned
                        ? "Could not update the strip drawing. Nothing was saved - close it without saving."
                        : "Finished updating the strip drawing.";
                    SolveMultiFamilyProgress.IsSolving = false;
                    SolveMultiFamilyProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveMultiFamilyProgress.StartTime);
                    SolveMultiFamilyProgress.WakeUp();
#pragma warning restore CA1416
                    #endregion
                }
                else if (request == SolveRequest.SolveMultipleProjects)
                {
                    #region SolveMultipleProjects Solve
                    // Cloud projects among the selected files get their local cache path set
                    // first, so the source paths used for copying below can be resolved.
                    foreach (var p in SelProjectFiles)
                    {
                        if (p.IsCloudModel)
                            ProjectTools.SetCloudModelLocalCacheFilepath(uiApp, p, doc);
                    }

                    // Get the solved category directory.
                    var solveMultipleDirInfo = new DirectoryInfo(projectDir.FullName + "\\" + GarbeRenDefaults.SolvedCategory);
                    solveMultipleDirInfo.Create();
                    var solvedDirectoryInfo = solveMultipleDirInfo;
                    if (doc.IsModelInCloud && isAPSAuthenticated)
                    {
                        var solvedPathInTemporaryFolderForCloudProcessing = SolveTools.GetSolvedPathInTemporaryFolderForCloudProcessing(isAPSAuthenticated, GarbeRenDefaults.SolvedCategory);
                        if (!string.IsNullOrEmpty(solvedPathInTemporaryFolderForCloudProcessing))
                            solvedDirectoryInfo = new DirectoryInfo(solvedPathInTemporaryFolderForCloudProcessing);
                    }
                    // Each project file listed in lspecFile gets a solved path. When
                    // SolvedFileName is empty it falls back to FileName, so a project "Tower" maps
                    // to "<solved folder>\Tower" + SolvedExtension + ".rvt". The selected files
                    // are given the same treatment.
                    var projectFiles = GarbeRenXml.GetRevitProjectFiles(lspecFile);
                    foreach (var pFile in projectFiles)
                    {
                        if (string.IsNullOrEmpty(pFile.SolvedFileName))
                            pFile.SolvedFileName = pFile.FileName;
                        pFile.SolvedFilePath = solveMultipleDirInfo.FullName + "\\" + pFile.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt";
                    }

                    foreach (var p in SelProjectFiles)
                    {
                        if (string.IsNullOrEmpty(p.SolvedFileName))
                            p.SolvedFileName = p.FileName;
                        p.SolvedFilePath = solveMultipleDirInfo.FullName + "\\" + p.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt";
                    }

                    // Unloads, in every open non-linked document, each top-level link whose
                    // absolute path contains any project's file name plus ".rvt". The solved
                    // copies can then be written and linked without those files being held loaded.
                    // The matching links are reloaded after all projects are done.
                    foreach (Document od in app.Application.Documents)
                    {
                        if (!od.IsValidObject || od.IsLinked)
                            continue;
                        var fec = new FilteredElementCollector(od);
                        fec.OfClass(typeof(RevitLinkType));
                        foreach (RevitLinkType rlt in fec)
                        {
                            if (rlt.IsExternalFileReference() && !rlt.IsNestedLink)
                            {
                                var absPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference().GetAbsolutePath());
                                var existingProjects = projectFiles.Where(pn => absPath.Contains(pn.FileName + ".rvt"));
                                if (existingProjects.Count() > 0)
                                    rlt.Unload(null);
                            }
                        }
                    }

                    // Each selected project is solved independently with its own log. Failures
                    // before the solve write a log entry and move on to the next project instead
                    // of stopping the batch.
                    foreach (var projFile in SelProjectFiles)
                    {
                        var performCloudFileUpload_SolveFile = projFile.IsCloudModel && !isAPSAuthenticated;

                        ExtApp.thisApp.sl = new SolveLog(request);
                        // orgSolveFileInfo always points into the solved category folder, while
                        // solvedFileInfo points into the temporary cloud folder when one is used.
                        // The two are the same path otherwise.
                        var orgSolveFileInfo = new FileInfo(solveMultipleDirInfo.FullName + "\\" + projFile.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt");
                        var solvedFileInfo = new FileInfo(solvedDirectoryInfo.FullName + "\\" + projFile.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt");
                        // A project without a local source path cannot be copied. The failure is
                        // written to the solve log, the progress advances, and the next project is
                        // taken.
                        if (string.IsNullOrEmpty(projFile.SourceFilePath))
                        {
                            ExtApp.thisApp.sl.Failed = true;
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("Unable to locate local Revit project file. Please try saving the project manually before solving. If this doesn't work, try re-adding it as a Project File.", "Local Revit project file not found."));
                            SolveTools.WriteSolveLog(projectDir, null, projFile, orgSolveFileInfo, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines);
                            UpdateSolveProgress(SolveMultipleProjectsProgress);
                            continue;
                        }

                        try
                        {
                            // The source model is copied over any existing solved file and made
                            // writable. A failure is passed to
                            // HandleExceptionWhenCreatingSolvedFile, logged, and the project is
                            // skipped.
                            var projFileInfo = new System.IO.FileInfo(projFile.SourceFilePath);
                            projFileInfo.CopyTo(solvedFileInfo.FullName, true);
                            FileTools.ClearReadOnlyAttribute(solvedFileInfo.FullName);
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var exception11 = ex;
                            SolveHandler.HandleExceptionWhenCreatingSolvedFile(exception11, "SolveMultipleProjects");
                            SolveTools.WriteSolveLog(projectDir, null, projFile, solvedFileInfo, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines);
                            UpdateSolveProgress(SolveMultipleProjectsProgress);
                            ProjectData.ClearProjectError();
                            continue;
                        }
                        SolveMultipleProjectsProgress.Message = solvedFileInfo.Name;
                        SolveMultipleProjectsProgress.WakeUp();
                        Document solvedDoc = null;
                        try
                        {
                            var solveItemList = new List<SolveItems>();
                            try
                            {
                                // Opening the copy can fail, for example on disk space, which
                                // RecordDiskSpaceIfNeeded is given the chance to record. The user
                                // sees a message box, the log is written, and the next project is
                                // taken.
                                solvedDoc = SolveTools.OpenAndDetachIfWorkshared(app, solvedFileInfo.FullName, doc.IsModelInCloud);
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                var exception12 = ex;
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception12.StackTrace, "An error occurred while opening the model: " + exception12.Message));
                                MessageBox.Show("An error occurred while opening the model: " + exception12.Message + "\r\n\r\n", "GarbeRen - Solve Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                                SolveTools.RecordDiskSpaceIfNeeded(exception12, projectDir.FullName);
                                SolveTools.WriteSolveLog(projectDir, null, projFile, solvedFileInfo, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines);
                                UpdateSolveProgress(SolveMultipleProjectsProgress);
                                ExtApp.thisApp.sl = null;
                                ProjectData.ClearProjectError();
                                continue;
                            }
                            try
                            {
                                // Preparation runs on the opened copy, unlike the active-project
                                // branch, which prepares the source document. Its first item is
                                // the document information for this project's solve.
                                ProcessProjectFile(null, solvedDoc, app, ref solveItemList);
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                var prepareException = ex;
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(prepareException.StackTrace, "An error occurred while preparing the model"));
                                Logger.LogDebug("Failed to prepare model. Exception: " + prepareException.Message);
                                Logger.LogWarning(prepareException);
                                MessageBox.Show("An error occurred while preparing the model: " + prepareException.Message + "\r\n\r\n", "GarbeRen - Solve Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                                SolveTools.WriteSolveLog(projectDir, null, projFile, solvedFileInfo, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines);
                                ExtApp.thisApp.sl = null;
                                ProjectData.ClearProjectError();
                                continue;
                            }
                            var docInfo = solveItemList.FirstOrDefault();
                            if (docInfo is null)
                            {
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "No document information available"));
                                SolveTools.CloseCurrentDocument(app, doc, solvedDoc, false);
                                SolveTools.WriteSolveLog(projectDir, null, projFile, solvedFileInfo, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines);
                                UpdateSolveProgress(SolveMultipleProjectsProgress);
                                ExtApp.thisApp.sl = null;
                                continue;
                            }

                            // Only non-workshared copies record a "<title>_backup" folder name for
                            // the backup cleanup after this project.
                            if (!solvedDoc.IsWorkshared)
                                foldersContainOriginalNameAndBackUp.Add(solvedDoc.Title + "_backup");

                            // Load links which exist in projects from the solved directory
                            var fec = new FilteredElementCollector(solvedDoc);
                            fec.OfClass(typeof(RevitLinkType));
                            foreach (RevitLinkType rlt in fec)
                            {
                                if (rlt.IsExternalFileReference() && !rlt.IsNestedLink)
                                {
                                    var extRef = rlt.GetExternalFileReference();
                                    if (extRef.PathType == PathType.Absolute)
                                    {
                                        var absoluteLinkPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(extRef.GetAbsolutePath());
                                        var linkName = System.IO.Path.GetFileNameWithoutExtension(absoluteLinkPath);
                                        if (linkName.EndsWith(GarbeRenDefaults.SolvedExtension))
                                            linkName = linkName.Substring(0, linkName.LastIndexOf(GarbeRenDefaults.SolvedExtension));

                                        var existingProjects = projectFiles.Where(pn => linkName == pn.FileName);
                                        if (existingProjects.Count() > 0)
                                        {
                                            var newRelLinkTo = "";
                                            if (absoluteLinkPath.Contains(GarbeRenDefaults.SolvedExtension + ".rvt"))
                                                newRelLinkTo = solveMultipleDirInfo.FullName + "\\" + rlt.Name;
                                            else
                                                newRelLinkTo = solveMultipleDirInfo.FullName + "\\" + rlt.Name.Replace(".rvt", GarbeRenDefaults.SolvedExtension + ".rvt");
                                            try
                                            {
                                                rlt.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(newRelLinkTo), null);
                                            }
                                            catch (Exception ex)
                                            {
                                                ProjectData.SetProjectError(ex);
                                                var exception13 = ex;
                                                Logger.LogWarning(exception13);
                                                ProjectData.ClearProjectError();
                                            }
                                        }
                                    }
                                }
                            }

                            // Get the primary option view
                            var primaryViewElemId = SettingTools.GetElemIdProjectSetting(solvedDoc, SchemaProvider.PrimarySolveViewSchema());

                            // Ensure the file has a primary view, otherwise only close it
                            if (primaryViewElemId is null || primaryViewElemId == ElementId.InvalidElementId)
                            {
                                Logger.LogWarning(string.Format("Primary Solve View not found for '{0}'.", solvedDoc.PathName));
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Primary Solve View not found."));
                            }
                            else
                            {
                                // A project marked DontMirror is never mirrored, even when Mirror
                                // is set for the run; the per-project value is used for the solve,
                                // the mirror process and the upload item.
                                var mirror = Mirror;

                                // Check if project should not be mirrored, ignore Mirror request if True
                                if (projFile.DontMirror)
                                    mirror = false;

                                // Activate every solve view plan before the primary view
                                var viewPlanCollector = new FilteredElementCollector(solvedDoc);
                                viewPlanCollector.OfClass(typeof(ViewPlan));
                                var viewPlanElements = viewPlanCollector.ToElements();
                                // Selects the non-template plan views that carry a valid entity of
                                // the solve-view schema, read through ElementDaoFactory. Each one
                                // is activated in turn before the primary view is made active.
                                var solveViewPlans = (from vp in viewPlanElements.Select(elem => (ViewPlan)elem)
                                                      let vpDao = ElementDaoFactory.Create(vp)
                                                      let entDao = vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)vpDao))
                                                      where !vp.IsTemplate && entDao.IsValid()
                                                      let viewP = (ElementDao)vpDao
                                                      select viewP.GetElement()).ToList();
                                foreach (ViewPlan solveViewPlan in solveViewPlans)
                                    uiApp.ActiveUIDocument.ActiveView = solveViewPlan;
                                uiApp.ActiveUIDocument.ActiveView = (View)solvedDoc.GetElement(primaryViewElemId);

                                ExtApp.thisApp.RollBackFailures = false;
                                ExtApp.thisApp.IgnoreWarningsWithoutResolutions = settings.IgnoreWarningsWithoutResolutions;

                                // The copy is solved with this project's mirror value and the item
                                // prepared from the copy. IgnoreWarningsWithoutResolutions follows
                                // the project setting only until the routines have finished.
                                SolveTools.SolveProject(solvedDoc, lspecFile, OptSels, mirror, ExecRoutines, null, null, null, false, false, null, app, docInfo);

                                if (mirror)
                                {
                                    await SolveTools.Exec_MirrorProcess(solvedDoc, uiApp, lspecFile);
                                }

                                if (ExecRoutines)
                                    SolveTools.Exec_SolveRoutinePhase_PostSolve_PostMirror(lspecFile, solvedDoc, OptSels);
                                ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;

                                if (ExportXray && SettingTools.IsXrayInstalled())
                                {
                                    try
                                    {
                                        // The export is written into the solved category folder
                                        // even when the copy sits in the temporary cloud folder,
                                        // and is named after the solved document's file. A failure
                                        // is recorded without marking the project failed.
                                        SolveTools.XrayCollect(solvedDoc, orgSolveFileInfo.DirectoryName + "\\" + System.IO.Path.GetFileNameWithoutExtension(solvedDoc.PathName) + ".xml", null, settings);
                                    }
                                    catch (Exception ex)
                                    {
                                        ProjectData.SetProjectError(ex);
                                        var exception16 = ex;
                                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception16.StackTrace, "Error exporting Pipeline Connect : " + exception16.Message));
                                        Logger.LogWarning(exception16);
                                        ProjectData.ClearProjectError();
                                    }
                                }

                                // FBX and IFC exports are skipped for authenticated cloud
                                // projects. Otherwise they are derived from orgSolveFileInfo in
                                // the solved category folder.
                                var saveCloudFileToApsLocation = projFile.IsCloudModel && isAPSAuthenticated;
                                if (!saveCloudFileToApsLocation)
                                {
                                    if (ExportFBX)
                                        SolveTools.ExportFBXViews(solvedDoc, orgSolveFileInfo);
                                    if (ExportIFC)
                                        SolveTools.ExportIFCViews(solvedDoc, orgSolveFileInfo);
                                }
                            }

                            try
                            {
                                // This branch has no separate save call; the copy is closed
                                // through CloseCurrentDocument with true as its last argument,
                                // unlike the other close calls in Execute. A close failure is only
                                // recorded.
                                SolveTools.CloseCurrentDocument(app, doc, solvedDoc, true);
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                var exception19 = ex;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception19.StackTrace, "An error occurred while closing the solved model"));
                                Logger.LogDebug("Failed to close model. Exception: " + exception19.Message);
                                Logger.LogWarning(exception19);
                                ProjectData.ClearProjectError();
                            }
                        }
                        catch (Exception ex)
                        {
                            // Catches failures in the open, solve, export and close steps for this
                            // project. The error dialog is shown, the log is marked failed, and
                            // the loop continues with the cloud queueing and log writing below.
                            ProjectData.SetProjectError(ex);
                            var exception20 = ex;
                            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("executing the Solve");
                            ExtApp.thisApp.sl.Failed = true;
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception20.StackTrace, "Error saving solved project: " + exception20.Message));
                            if (Logger.IsRevitApiContextException(exception20))
                                Logger.LogWarning(exception20);
                            else
                                Logger.LogError("SolveMultipleProjects", exception20);
                            ProjectData.ClearProjectError();
                        }

                        // Queues the project for upload as the active-project branch does, using
                        // orgSolveFileInfo for exports and solvedFileInfo for the model. Without a
                        // token, an item is dequeued at once and written to a file.
                        if (performCloudFileUpload_SolveFile || isAPSAuthenticated)
                        {
                            var mirror = Mirror;
                            // Check if project should not be mirrored, ignore Mirror request if True
                            if (projFile.DontMirror)
                                mirror = false;

                            var solveRevitItem = new SolveRevitItem(request, lspecFile, orgSolveFileInfo, solvedFileInfo, mirror, ExportFBX, ExportIFC);
                            APSTools.CloudModelUploadList.Enqueue(solveRevitItem);
                            if (performCloudFileUpload_SolveFile)
                            {
                                var uploadList = APSTools.CloudModelUploadList.Dequeue();
                                uploadList.SerializeObjectToFile();
                            }
                            if (isAPSAuthenticated && enableVersionLimit)
                            {
                                var cleanupFolderId = SolveTools.GetCleanupFolderId(lspecFile, solvedFileInfo);
                                if (!cleanupFolderIds.Contains(cleanupFolderId))
                                    cleanupFolderIds.Add(cleanupFolderId);
                            }
                        }
                        // The backup cleanup runs after each project against the solved category
                        // folder, with the names recorded so far in the run, so folders from
                        // earlier projects are checked again on each pass.
                        var backupFolders = solveMultipleDirInfo.GetDirectories();
                        SolveTools.DeleteUnusedBackupFolders(foldersContainOriginalNameAndBackUp, backupFolders, ExtApp.thisApp.sl);
                        SolveTools.WriteSolveLog(projectDir, null, projFile, solvedFileInfo, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines);
                        UpdateSolveProgress(SolveMultipleProjectsProgress);
                    }

                    // Reload the unloaded links to project files
                    foreach (Document od in app.Application.Documents)
                    {
                        // Reloads the links that the unload pass above released. Only links still
                        // Unloaded whose path contains a project file name plus ".rvt" are
                        // reloaded, and each failure is logged without stopping the loop.
                        if (!od.IsValidObject || od.IsLinked)
                            continue;
                        var fec = new FilteredElementCollector(od);
                        fec.OfClass(typeof(RevitLinkType));
                        foreach (RevitLinkType rlt in fec)
                        {
                            if (rlt.IsExternalFileReference() && !rlt.IsNestedLink && rlt.GetExternalFileReference().GetLinkedFileStatus() == LinkedFileStatus.Unloaded)
                            {
                                var absPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference().GetAbsolutePath());
                                var existingProjects = projectFiles.Where(pn => absPath.Contains(pn.FileName + ".rvt"));
                                if (existingProjects.Count() > 0)
                                {
                                    try
                                    {
                                        rlt.Reload();
                                    }
                                    catch (Exception ex)
                                    {
                                        ProjectData.SetProjectError(ex);
                                        var exception21 = ex;
                                        Logger.LogWarning(exception21);
                                        ProjectData.ClearProjectError();
                                    }
                                }
                            }
                        }
                    }

                    // Removes numbered saves matching "*" + SolvedExtension + ".*.rvt" from the
                    // solved category folder. The solved files themselves lack the extra dot
                    // segment and are kept.
                    var prevFiles = solveMultipleDirInfo.GetFiles("*" + GarbeRenDefaults.SolvedExtension + ".*.rvt");
                    for (int k = 0; k < prevFiles.Length; k++)
                    {
                        FileInfo prevFile = prevFiles[k];
                        try
                        {
                            prevFile.Delete();
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var exception7 = ex;
                            Logger.LogWarning(exception7);
                            ProjectData.ClearProjectError();
                        }
                    }

                    // With a token, every queued cloud model is exported, the non-Revit outputs
                    // are uploaded, and version cleanup runs once for all projects. This happens
                    // after the local files are complete.
                    if (isAPSAuthenticated)
                    {
                        SolveMultipleProjectsProgress.Message = "Uploading";
                        SolveTools.ExportSolvedCloudModel(lspecFile, app, doc, null, true, null);
                        var performXrayExport_Opt1 = ExportXray && SettingTools.IsXrayInstalled();
                        SolveTools.UploadNonRevitFiles(app, lspecFile, projectDir, true, null, performXrayExport_Opt1);
                        SolveTools.PerformVersionLimitCleanup(lspecFile, cleanupFolderIds);
                    }
                    SolveMultipleProjectsProgress.IsSolving = false;
                    SolveMultipleProjectsProgress.Message = "";
                    SolveMultipleProjectsProgress.WakeUp();
                    #endregion
                }
                else if (request == SolveRequest.SolveOptionSets)
                {
                    #region SolveOptionSets Solve
                    // Gathers the cleanup inputs over all option sets and files: the backup-name
                    // lists per solved file, every subfolder of each option folder, the temporary
                    // model files, and the prepared items that each solve uses as document
                    // information.
                    var AllFileToClearPathList = new List<List<string>>();
                    var AllOldPreviewFolder = new List<DirectoryInfo>();
                    var cleanupFiles = new List<FileInfo>();
                    var previewItemList = new List<SolveItems>();

                    foreach (var p in SelProjectFiles)
                    {
                        if (p.IsCloudModel)
                            ProjectTools.SetCloudModelLocalCacheFilepath(uiApp, p, doc);
                    }

                    // An empty or whitespace OutputCategory falls back to the default option-set
                    // category. For authenticated cloud sources, models go to a temporary folder,
                    // while DWG, PDF, FBX and IFC outputs still go to the category folder.
                    var solveOptionSetsCategory = string.IsNullOrWhiteSpace(OutputCategory) ? GarbeRenDefaults.OptionSetsCategory : this.OutputCategory;
                    var previewDirectoryInfo = new DirectoryInfo(projectDir.FullName + "\\" + solveOptionSetsCategory);
                    var solvedDirectoryInfo = previewDirectoryInfo;
                    if (doc.IsModelInCloud && isAPSAuthenticated)
                    {
                        var solvedPathInTemporaryFolderForCloudProcessing = SolveTools.GetSolvedPathInTemporaryFolderForCloudProcessing(isAPSAuthenticated, solveOptionSetsCategory);
                        if (!string.IsNullOrEmpty(solvedPathInTemporaryFolderForCloudProcessing))
                            solvedDirectoryInfo = new DirectoryInfo(solvedPathInTemporaryFolderForCloudProcessing);
                    }
                    var solvedXrayDirectoryInfo = new DirectoryInfo(projectDir.FullName + "\\" + GarbeRenDefaults.OptionSetsXrayCategory);

                    foreach (var p in SelProjectFiles)
                    {
                        if (string.IsNullOrEmpty(p.SolvedFileName))
                            p.SolvedFileName = p.FileName;
                    }

                    var projectFiles = GarbeRenXml.GetRevitProjectFiles(lspecFile);
                    // Unloads the top-level links to listed projects in every open non-linked
                    // document before the option-set copies are made. The same matching rule
                    // reloads them after all option sets are done.
                    foreach (Document od in app.Application.Documents)
                    {
                        if (!od.IsValidObject || od.IsLinked)
                            continue;
                        var fec = new FilteredElementCollector(od);
                        fec.OfClass(typeof(RevitLinkType));
                        foreach (RevitLinkType rlt in fec)
                        {
                            if (rlt.IsExternalFileReference() && !rlt.IsNestedLink)
                            {
                                var absPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference().GetAbsolutePath());
                                var existingProjects = projectFiles.Where(pn => absPath.Contains(pn.FileName + ".rvt"));
                                if (existingProjects.Count() > 0)
                                    rlt.Unload(null);
                            }
                        }
                    }
                    // One options object is shared by every workshared SaveAs below: it overwrites
                    // existing files and saves the result as a central model.
                    var saveAsOptions = new SaveAsOptions();
                    saveAsOptions.OverwriteExistingFile = true;
                    var worksharingOpts = new WorksharingSaveAsOptions();
                    worksharingOpts.SaveAsCentral = true;
                    saveAsOptions.SetWorksharingOptions(worksharingOpts);
                    // For each Option Set create its directory and process pfile into its folder
                    foreach (var o in OptSets)
                    {
                        // Each option set starts a new backup-name list. OptSels is rebuilt from
                        // the file's default selections plus this set's selections. The handler
                        // field keeps the last set's selections after the loop.
                        foldersContainOriginalNameAndBackUp = new List<string>();
                        OptSels = GarbeRenXml.GetDefaultOptSetOptSels(lspecFile, true);
                        // For a selection whose group has a code, a group-code entry is added
                        // unless a code-only entry with that code is already present. A selection
                        // in group "G1" thus adds an entry "G1" with the group's name once.
                        foreach (var optSel in o.OptSels.ToList())
                        {
                            OptSels.Add(optSel);
                            if (!string.IsNullOrEmpty(optSel.OptGroup.Code))
                                if (OptSels.Where(opS => opS.CodeOnly && opS.Code == optSel.OptGroup.Code).ToList().Count < 1)
                                    OptSels.Add(new OptSel(optSel.OptGroup.Code, optSel.OptGroup.Name, false));
                        }
                        OptSels.Add(new OptSel("ALWAYS", "", false));
                        if (Mirror) OptSels.Add(new OptSel("MIRROR", "", false));

                        // The option folder sits under the category folder: "<category>\A" for set
                        // code A, or "<category>\M-A" when mirroring. Both the preview and solved
                        // folders are created if missing.
                        var mirrorMod = "";
                        if (Mirror) mirrorMod = "\\M-";
                        else mirrorMod = "\\";
                        var previewCodeDirectory = new DirectoryInfo(previewDirectoryInfo.FullName + mirrorMod + o.Code);
                        var solvedCodeDirectory = new DirectoryInfo(solvedDirectoryInfo.FullName + mirrorMod + o.Code);
                        if (!previewCodeDirectory.Exists) previewCodeDirectory.Create();
                        if (!solvedCodeDirectory.Exists) solvedCodeDirectory.Create();

                        SolveItems primaryOptionDocInfo = null;
                        SolveItems processDocInfo = null;
                        foreach (var pFile in SelProjectFiles)
                        {
                            ExtApp.thisApp.sl = new SolveLog(request);

                            // With a single selected file, the open source document is prepared
                            // once per option set, and its prepared item is found by the preview
                            // path derived from the source. "...\Tower.rvt" maps to "...\Tower" +
                            // PreviewExtension + ".rvt". A preparation error skips the file, and a
                            // missing item ends Execute.
                            if (SelProjectFiles.Count == 1 && primaryOptionDocInfo is null)
                            {
                                processDocInfo = TryProcessProjectFile(pFile, doc, app, ref previewItemList);
                                if (processDocInfo is null)
                                {
                                    // There is an error in the project, don't create a preview
                                    SolveTools.WriteSolveLog(projectDir, o, pFile, new FileInfo(solvedCodeDirectory.FullName + "\\" + pFile.SolvedFileName + mirrorMod + o.Code + ".rvt"), OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, generatePDF: ExportPDF);
                                    ExtApp.thisApp.sl = null;
                                    continue;
                                }
                                primaryOptionDocInfo = previewItemList.Where(pi => pi.previewDoc.PathName == System.IO.Path.GetDirectoryName(pFile.SourceFilePath) + "\\" + System.IO.Path.GetFileNameWithoutExtension(pFile.SourceFilePath) + GarbeRenDefaults.PreviewExtension + ".rvt").FirstOrDefault();
                                if (primaryOptionDocInfo is null)
                                {
                                    ExtApp.thisApp.sl.Failed = true;
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "No document information available"));
                                    return;
                                }
                            }

                            // performCloudFileUpload_SolveFile (cloud without a token) and
                            // saveCloudFileToApsLocation (cloud with a token) pick the upload
                            // handling and whether local exports run.
                            var performCloudFileUpload_SolveFile = pFile.IsCloudModel && !isAPSAuthenticated;
                            var saveCloudFileToApsLocation = pFile.IsCloudModel && isAPSAuthenticated;
                            // A file whose Rule fails against this set's OptSels is skipped
                            // silently, with no log entry and no progress step.
                            if (!string.IsNullOrEmpty(pFile.Rule))
                            {
                                if (!OptionRule.SolveRule(OptSels, pFile.Rule))
                                    continue;
                            }
                            ExtApp.thisApp.sl = new SolveLog(request);
                            if (SolveOptionSetsProgress.AbortSolve)
                                return;
                            // File names use a dash form of the mirror marker: SolvedFileName
                            // "Tower" with set code A gives "Tower-A.rvt", or "Tower-M-A.rvt" when
                            // mirroring. orgSolveFileInfo is in the preview option folder and
                            // orgSolveFileInfo_XrayModel in the solved option folder.
                            if (Mirror) mirrorMod = "-M-";
                            else mirrorMod = "-";

                            var orgSolveFileInfo = new FileInfo(previewCodeDirectory.FullName + "\\" + pFile.SolvedFileName + mirrorMod + o.Code + ".rvt");
                            var orgSolveFileInfo_XrayModel = new FileInfo(solvedCodeDirectory.FullName + "\\" + pFile.SolvedFileName + mirrorMod + o.Code + ".rvt");

                            if (string.IsNullOrEmpty(pFile.SourceFilePath))
                            {
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("Unable to locate local Revit project file. Please try saving the project manually before solving. If this doesn't work, try re-adding it as a Project File.", "Local Revit project file not found."));
                                SolveTools.WriteSolveLog(projectDir, o, pFile, orgSolveFileInfo_XrayModel, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, generatePDF: ExportPDF);
                                UpdateSolveProgress(SolveOptionSetsProgress);
                                continue;
                            }

                            // pfile local base file check
                            var solveFile = new FileInfo(orgSolveFileInfo_XrayModel.FullName.Replace(".rvt", "(Tmp).rvt"));
                            var solveFilePurged = new FileInfo(orgSolveFileInfo_XrayModel.FullName.Replace(".rvt", "(Tmp-Purged).rvt"));
                            var projFileInfo = new System.IO.FileInfo(pFile.SourceFilePath);
                            try
                            {
                                projFileInfo.CopyTo(solveFile.FullName, true);
                                FileTools.ClearReadOnlyAttribute(solveFile.FullName);
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                var exception22 = ex;
                                Logger.LogWarning(exception22);
                                ProjectData.ClearProjectError();
                            }
                            SolveOptionSetsProgress.Message = orgSolveFileInfo_XrayModel.Name;
                            SolveOptionSetsProgress.WakeUp();
                            Document solvedDoc = null;
                            try
                            {
                                // A failed open is recorded on the log, shown to the user and
                                // checked for disk space. The log is then written against the
                                // final file name, and the next file is taken.
                                solvedDoc = SolveTools.OpenAndDetachIfWorkshared(app, solveFile.FullName, doc.IsModelInCloud);
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                var exception23 = ex;
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception23.StackTrace, "An error occurred while opening the model: " + exception23.Message));
                                MessageBox.Show("An error occurred while opening the model: " + exception23.Message + "\r\n\r\n", "GarbeRen - Solve Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                                SolveTools.RecordDiskSpaceIfNeeded(exception23, projectDir.FullName);
                                SolveTools.WriteSolveLog(projectDir, o, pFile, new FileInfo(solvedCodeDirectory.FullName + "\\" + pFile.SolvedFileName + mirrorMod + o.Code + ".rvt"), OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, generatePDF: ExportPDF);
                                UpdateSolveProgress(SolveOptionSetsProgress);
                                ExtApp.thisApp.sl = null;
                                ProjectData.ClearProjectError();
                                continue;
                            }

                            if (!solvedDoc.IsWorkshared)
                                foldersContainOriginalNameAndBackUp.Add(solvedDoc.Title + "_backup");

                            // With several files, each opened temporary copy is prepared on its
                            // own, and its item is looked up by the preview path derived from the
                            // copy's path. A preparation error skips the file.
                            if (SelProjectFiles.Count > 1)
                            {
                                if (TryProcessProjectFile(null, solvedDoc, app, ref previewItemList) is null)
                                {
                                    // There is an error in the project, don't create a preview
                                    SolveTools.WriteSolveLog(projectDir, o, pFile, new FileInfo(solvedCodeDirectory.FullName + "\\" + pFile.SolvedFileName + mirrorMod + o.Code + ".rvt"), OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, generatePDF: ExportPDF);
                                    ExtApp.thisApp.sl = null;
                                    continue;
                                }
                                primaryOptionDocInfo = previewItemList.Where(pi => pi.previewDoc.PathName == System.IO.Path.GetDirectoryName(solvedDoc.PathName) + "\\" + System.IO.Path.GetFileNameWithoutExtension(solvedDoc.PathName) + GarbeRenDefaults.PreviewExtension + ".rvt").FirstOrDefault();
                            }

                            // The purge setting is read from the solved copy. When it is set, the
                            // copy is purged after exporting, and the purged save becomes the
                            // source of the final file.
                            var purgeAfterSolve = SettingTools.GetBoolProjectSetting(solvedDoc, SchemaProvider.PurgeAfterSolveSchema());
                            // Repoints absolute links to listed projects into this set's preview
                            // folder with the set code added. A link "Site" + SolvedExtension +
                            // ".rvt" becomes "Site-A.rvt" or "Site-M-A.rvt". A link "Site.rvt" is
                            // renamed the same way, with ".rvt" replaced. A failed load is only
                            // logged.
                            foreach (RevitLinkType rv in new FilteredElementCollector(solvedDoc).OfClass(typeof(RevitLinkType)))
                            {
                                if (rv.IsExternalFileReference() && !rv.IsNestedLink)
                                {
                                    var extRef = rv.GetExternalFileReference();
                                    if (extRef.PathType == PathType.Absolute)
                                    {
                                        var absoluteLinkPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(extRef.GetAbsolutePath());
                                        var linkName = System.IO.Path.GetFileNameWithoutExtension(absoluteLinkPath);
                                        if (linkName.EndsWith(GarbeRenDefaults.SolvedExtension))
                                            linkName = linkName.Substring(0, linkName.LastIndexOf(GarbeRenDefaults.SolvedExtension));

                                        var existingProjects = projectFiles.Where(pn => linkName == pn.FileName);
                                        if (existingProjects.Count() > 0)
                                        {
                                            var newRelLinkTo = "";
                                            if (absoluteLinkPath.Contains(GarbeRenDefaults.SolvedExtension + ".rvt"))
                                            {
                                                if (Mirror)
                                                    newRelLinkTo = previewCodeDirectory.FullName + "\\" + rv.Name.Replace(GarbeRenDefaults.SolvedExtension + ".rvt", "-M-" + o.Code + ".rvt");
                                                else
                                                    newRelLinkTo = previewCodeDirectory.FullName + "\\" + rv.Name.Replace(GarbeRenDefaults.SolvedExtension + ".rvt", "-" + o.Code + ".rvt");
                                            }
                                            else
                                            {
                                                if (Mirror)
                                                    newRelLinkTo = previewCodeDirectory.FullName + "\\" + rv.Name.Replace(".rvt", "-M-" + o.Code + ".rvt");
                                                else
                                                    newRelLinkTo = previewCodeDirectory.FullName + "\\" + rv.Name.Replace(".rvt", "-" + o.Code + ".rvt");
                                            }
                                            try
                                            {
                                                rv.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(newRelLinkTo), null);
                                            }
                                            catch (Exception ex)
                                            {
                                                ProjectData.SetProjectError(ex);
                                                var exception24 = ex;
                                                Logger.LogWarning(exception24);
                                                ProjectData.ClearProjectError();
                                            }
                                        }
                                    }
                                }
                            }
                            // Get the primary option view
                            var elemIdPrimarySolveView = SettingTools.GetElemIdProjectSetting(solvedDoc, SchemaProvider.PrimarySolveViewSchema());

                            // Ensure the file has a primary view, otherwise only close it
                            if (elemIdPrimarySolveView is null || elemIdPrimarySolveView == ElementId.InvalidElementId)
                            {
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Primary Solve View not found."));
                            }
                            else
                            {
                                var mirror = Mirror;
                                // Check if project should not be mirrored, ignore Mirror request if True
                                if (pFile.DontMirror)
                                    mirror = false;

                                // This branch suppresses warnings with IgnoreWarnings, unlike the
                                // single-project branches, which use the project setting for
                                // IgnoreWarningsWithoutResolutions. The flag is cleared after the
                                // DWG export. The solve receives the option set, the file,
                                // ExportViews and the prepared item.
                                ExtApp.thisApp.RollBackFailures = false;
                                ExtApp.thisApp.IgnoreWarnings = true;
                                SolveTools.SolveProject(solvedDoc, lspecFile, OptSels, mirror, ExecRoutines, o, pFile, ExportViews, false, false, null, app, primaryOptionDocInfo);

                                // Mirror the project if request
                                if (mirror)
                                {
                                    await SolveTools.Exec_MirrorProcess(solvedDoc, uiApp, lspecFile);
                                }

                                if (ExecRoutines)
                                    SolveTools.Exec_SolveRoutinePhase_PostSolve_PostMirror(lspecFile, solvedDoc, OptSels);
                                // Export DWG
                                if (!saveCloudFileToApsLocation)
                                    SolveTools.ExportDWG(lspecFile, solvedDoc, mirror, o, ExportViews, pFile, orgSolveFileInfo);
                                ExtApp.thisApp.IgnoreWarnings = false;

                                // Export PDF
                                if (!saveCloudFileToApsLocation && ExportPDF)
                                {
                                    // The QC PDF setting is read from the active document, not
                                    // from the solved copy. Item1 is passed as the view sheet set
                                    // id and Item2 as the PDF export settings id. Without a
                                    // setting, the PDF is skipped and a message recorded.
                                    var pdfExportSetting = SettingTools.GetQcPdfExportSetting(doc);
                                    if (pdfExportSetting == null)
                                    {
                                        var msg = "QC PDF export requested but no QC PDF export setting is configured (Settings > QC Option Sets). Skipping PDF export.";
                                        Logger.LogWarning(msg);
                                        if (ExtApp.thisApp.sl != null)
                                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", msg));
                                    }
                                    else
                                    {
                                        SolveTools.PublishFormat_DWF_DWFx_PDF(
                                            previewCodeDirectory.FullName,
                                            o.Code,
                                            OptSels,
                                            doc,
                                            solvedDoc,
                                            pFile,
                                            false,
                                            false,
                                            true,
                                            false,
                                            null,
                                            false,
                                            null,
                                            new QcPdfExportOverride
                                            {
                                                ViewSheetSetId = pdfExportSetting.Item1,
                                                ExportPDFSettingsId = pdfExportSetting.Item2
                                            });
                                    }
                                }

                                // Purge file
                                try
                                {
                                    // GetPurgeableElements fills ids by ref and returns whether it
                                    // succeeded. Elements are only deleted, in their own
                                    // transaction, when the call succeeded and found at least one,
                                    // and any failure is only logged.
                                    if (purgeAfterSolve)
                                    {
                                        IList<ElementId> ids = null;
                                        if (PurgeTools.GetPurgeableElements(solvedDoc, ref ids) && ids.Count > 0)
                                        {
                                            using (Transaction trans = new Transaction(solvedDoc, "Purge Unused"))
                                            {
                                                trans.Start();
                                                solvedDoc.Delete(ids);
                                                trans.Commit();
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var exception25 = ex;
                                    Logger.LogWarning(exception25);
                                    ProjectData.ClearProjectError();
                                }

                                try
                                {
                                    SolveOptionSetsService.SaveSolvedProjectXml(orgSolveFileInfo, pFile);
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var exception26 = ex;
                                    Logger.LogWarning(exception26);
                                    ProjectData.ClearProjectError();
                                }
                                try
                                {
                                    // The export file is written only when ExportXray is set, the
                                    // exporter is installed and the option set is marked
                                    // ForMaterials. It goes into the separate export category
                                    // folder, which is created on first use.
                                    if (ExportXray)
                                    {
                                        if (SettingTools.IsXrayInstalled())
                                        {
                                            if (!solvedXrayDirectoryInfo.Exists)
                                                solvedXrayDirectoryInfo.Create();
                                            if (o != null && o.ForMaterials)
                                            {
                                                var orgXrayFileInfo_XrayModel = GenerateXrayExportFileName(solvedXrayDirectoryInfo, o, pFile, solvedDoc, Mirror);
                                                SolveTools.XrayCollect(solvedDoc, orgXrayFileInfo_XrayModel, o, settings);
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var exception27 = ex;
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception27.StackTrace, "Error exporting Pipeline Connect : " + exception27.Message));
                                    Logger.LogWarning(exception27);
                                    ProjectData.ClearProjectError();
                                }
                                // Export FBX If marked True
                                if (!saveCloudFileToApsLocation)
                                {
                                    if (ExportFBX)
                                        SolveTools.ExportFBXViews(solvedDoc, new System.IO.FileInfo(orgSolveFileInfo.FullName));
                                    if (ExportIFC)
                                        SolveTools.ExportIFCViews(solvedDoc, new System.IO.FileInfo(orgSolveFileInfo.FullName));
                                }
                                try
                                {
                                    // With purging, the copy is saved to the purged file name,
                                    // using the central save options when it is workshared.
                                    // Without purging, the temporary copy is saved in place. A
                                    // save error is recorded without marking the file failed.
                                    if (purgeAfterSolve)
                                        if (solvedDoc.IsWorkshared)
                                            solvedDoc.SaveAs(ModelPathUtils.ConvertUserVisiblePathToModelPath(solveFilePurged.FullName), saveAsOptions);
                                        else
                                            solvedDoc.SaveAs(solveFilePurged.FullName);
                                    else
                                        solvedDoc.Save();
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var exception28 = ex;
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception28.StackTrace, "An error occurred while saving the solved model"));
                                    Logger.LogDebug("Failed to save document. Exception: " + exception28.Message);
                                    Logger.LogWarning(exception28);
                                    ProjectData.ClearProjectError();
                                }
                                try
                                {
                                    // A workshared copy is also saved directly to the final file
                                    // name as a central model. Non-workshared copies reach the
                                    // final name by a file copy after closing.
                                    if (solvedDoc.IsWorkshared)
                                        solvedDoc.SaveAs(ModelPathUtils.ConvertUserVisiblePathToModelPath(orgSolveFileInfo_XrayModel.FullName), saveAsOptions);
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var exception29 = ex;
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception29.StackTrace, "An error occurred while saving the solved model"));
                                    Logger.LogDebug("Failed to save document. Exception: " + exception29.Message);
                                    Logger.LogWarning(exception29);
                                    ProjectData.ClearProjectError();
                                }
                            }

                            var isWorkShared = solvedDoc.IsWorkshared; // Cache this since we are about to close the document
                            try
                            {
                                SolveTools.CloseCurrentDocument(app, doc, solvedDoc, false);
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                var exception30 = ex;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception30.StackTrace, "An error occurred while closing the solved model"));
                                Logger.LogDebug("Failed to close model. Exception: " + exception30.Message);
                                Logger.LogWarning(exception30);
                                ProjectData.ClearProjectError();
                            }
                            // Handle non central model
                            if (!isWorkShared)
                            {
                                try
                                {
                                    if (purgeAfterSolve && System.IO.File.Exists(solveFilePurged.FullName))
                                    {
                                        var purgedFile = new System.IO.FileInfo(solveFilePurged.FullName);
                                        purgedFile.CopyTo(orgSolveFileInfo_XrayModel.FullName, true);
                                        FileTools.ClearReadOnlyAttribute(orgSolveFileInfo_XrayModel.FullName);
                                    }
                                    else
                                    {
                                        var sFile = new FileInfo(solveFile.FullName);
                                        sFile.CopyTo(orgSolveFileInfo_XrayModel.FullName, true);
                                        FileTools.ClearReadOnlyAttribute(orgSolveFileInfo_XrayModel.FullName);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var exception31 = ex;
                                    ExtApp.thisApp.sl.Failed = true;
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception31.StackTrace, "Error saving solved project: " + exception31.Message));
                                    SolveTools.WriteSolveLog(projectDir, o, pFile, orgSolveFileInfo_XrayModel, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, generatePDF: ExportPDF);
                                    UpdateSolveProgress(SolveOptionSetsProgress);
                                    ProjectData.ClearProjectError();
                                    continue;
                                }
                            }

                            // The temporary file is always queued for deletion at the end of the
                            // run, and the purged file too when it exists.
                            if (purgeAfterSolve && File.Exists(solveFilePurged.FullName))
                            {
                                cleanupFiles.Add(solveFilePurged);
                                cleanupFiles.Add(solveFile);
                            }
                            else
                            {
                                cleanupFiles.Add(solveFile);
                            }

                            // Adds numbered saves of the temporary file from the preview option
                            // folder to the deletion list. The pattern turns "Tower-A(Tmp).rvt"
                            // into "Tower-A(Tmp).*.rvt", so "Tower-A(Tmp).0001.rvt" is matched.
                            var solveFileLeftovers = previewCodeDirectory.GetFiles(solveFile.Name.Replace(o.Code + "(Tmp).rvt", o.Code + "(Tmp).*.rvt"));
                            for (int j = 0; j < solveFileLeftovers.Length; j++)
                            {
                                FileInfo solveFileLeftover = solveFileLeftovers[j];
                                try
                                {
                                    cleanupFiles.Add(solveFileLeftover);
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var exception32 = ex;
                                    Logger.LogWarning(exception32);
                                    ProjectData.ClearProjectError();
                                }
                            }
                            // Backup folders of the temporary and purged copies are added to this
                            // set's name list. That list and every current subfolder of the
                            // preview option folder are saved for the backup cleanup at the end.
                            var foldersContainOriginalNameAndBackUp_temp = previewCodeDirectory.GetDirectories()
                                .Where(x => x.Name.EndsWith("(Tmp-Purged)_backup") || x.Name.EndsWith("(Tmp)_backup"))
                                .Select(x => x.Name)
                                .ToList();
                            foldersContainOriginalNameAndBackUp.AddRange(foldersContainOriginalNameAndBackUp_temp);
                            AllFileToClearPathList.Add(foldersContainOriginalNameAndBackUp);
                            var folders = previewCodeDirectory.GetDirectories();
                            AllOldPreviewFolder.AddRange(folders);

                            if (performCloudFileUpload_SolveFile || isAPSAuthenticated)
                            {
                                // Check if option should not be mirrored, ignore Mirror request if True
                                var mirror = Mirror;
                                if (pFile.DontMirror)
                                    mirror = false;

                                // The upload item carries the option set, the file and
                                // ExportViews, with the preview-folder file for exports and the
                                // solved-folder file as the model. Without a token, an item is
                                // dequeued at once and written to a file.
                                var orgSolveFileInfo_modified = new FileInfo(orgSolveFileInfo_XrayModel.FullName);
                                var solveRevitItem = new SolveRevitItem(request, lspecFile, new FileInfo(orgSolveFileInfo.FullName), orgSolveFileInfo_modified, mirror, ExportFBX, ExportIFC);
                                solveRevitItem.ExportViews = ExportViews;
                                solveRevitItem.OptSet = o;
                                solveRevitItem.ProjectFile = pFile;
                                APSTools.CloudModelUploadList.Enqueue(solveRevitItem);
                                if (performCloudFileUpload_SolveFile)
                                {
                                    var uploadList = APSTools.CloudModelUploadList.Dequeue();
                                    uploadList.SerializeObjectToFile();
                                }
                                if (isAPSAuthenticated && enableVersionLimit)
                                {
                                    var cleanupFolderId = SolveTools.GetCleanupFolderId(lspecFile, orgSolveFileInfo_modified);
                                    if (!cleanupFolderIds.Contains(cleanupFolderId))
                                        cleanupFolderIds.Add(cleanupFolderId);
                                }
                            }
                            SolveTools.WriteSolveLog(projectDir, o, pFile, orgSolveFileInfo_XrayModel, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, generatePDF: ExportPDF);
                            UpdateSolveProgress(SolveOptionSetsProgress);
                            // Cancellation is checked after each file's log and progress update,
                            // and it ends Execute at once with the message "Canceled".
                            if (SolveOptionSetsProgress.AbortSolve)
                            {
                                SolveOptionSetsProgress.Message = "Canceled";
                                return;
                            }
                        }

                        try
                        {
                            // In the single-file case, the source prepared for this option set is
                            // closed when its item says so, before the next option set prepares it
                            // again.
                            if (processDocInfo != null && SelProjectFiles.Count == 1)
                            {
                                var processedDoc = processDocInfo.ProcessedDocument;
                                if (processDocInfo.ShouldCloseDocument)
                                    SolveTools.CloseCurrentDocument(app, doc, processedDoc, false);
                            }
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var exception34 = ex;
                            Logger.LogDebug("Failed to close model. Exception: " + exception34.Message);
                            Logger.LogWarning(exception34);
                            ProjectData.ClearProjectError();
                        }
                    }
                    // Reload the unloaded links to project files
                    foreach (Document od in app.Application.Documents)
                    {
                        // Reloads the project links unloaded before the option sets. Only links
                        // still Unloaded whose path contains a project file name plus ".rvt" are
                        // reloaded, and failures are logged.
                        if (!od.IsValidObject || od.IsLinked)
                            continue;
                        var fec = new FilteredElementCollector(od);
                        fec.OfClass(typeof(RevitLinkType));
                        foreach (RevitLinkType rlt in fec)
                        {
                            if (rlt.IsExternalFileReference() && !rlt.IsNestedLink && rlt.GetExternalFileReference().GetLinkedFileStatus() == LinkedFileStatus.Unloaded)
                            {
                                var absPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference().GetAbsolutePath());
                                var existingProjects = projectFiles.Where(pn => absPath.Contains(pn.FileName + ".rvt"));
                                if (existingProjects.Count() > 0)
                                {
                                    try
                                    {
                                        rlt.Reload();
                                    }
                                    catch (Exception ex)
                                    {
                                        ProjectData.SetProjectError(ex);
                                        var exception35 = ex;
                                        Logger.LogWarning(exception35);
                                        ProjectData.ClearProjectError();
                                    }
                                }
                            }
                        }
                    }
                    // Processing the SolveOpSet for Cloud Model
                    if (isAPSAuthenticated)
                    {
                        // With a token, every queued model is exported, and the non-Revit files of
                        // all option sets are uploaded with the third argument false, unlike the
                        // single and multiple project branches, which pass true. Version cleanup
                        // runs last.
                        SolveOptionSetsProgress.Message = "Uploading";
                        SolveTools.ExportSolvedCloudModel(lspecFile, app, doc, null, true, null);
                        var performXrayExport_Opt2 = ExportXray && SettingTools.IsXrayInstalled();
                        SolveTools.UploadNonRevitFiles(app, lspecFile, projectDir, false, OptSets, performXrayExport_Opt2);
                        SolveTools.PerformVersionLimitCleanup(lspecFile, cleanupFolderIds);
                    }

                    // Always clean up files and folders
                    SolveOptionSetsProgress.Message = "";
                    // The progress display is finished and woken before the files are deleted, so
                    // the dialog reports completion while the cleanup below still runs.
                    SolveOptionSetsProgress.IsSolving = false;
                    SolveOptionSetsProgress.FinishTime = DateAndTime.Now;
                    SolveOptionSetsProgress.AbortSolve = true;
                    SolveOptionSetsProgress.WakeUp();
                    // Deletes each temporary, purged and numbered file collected. Files already
                    // gone or locked only produce a log entry, so the loop always reaches the
                    // backup cleanup.
                    foreach (var f in cleanupFiles)
                    {
                        try
                        {
                            f.Delete();
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var exception33 = ex;
                            Logger.LogWarning(exception33);
                            ProjectData.ClearProjectError();
                        }
                    }
                    // Each recorded backup-name list is checked against all collected preview
                    // subfolders, so one cleanup call runs per solved file.
                    for (int i = 0; i <= AllFileToClearPathList.Count - 1; i++)
                    {
                        SolveTools.DeleteUnusedBackupFolders(AllFileToClearPathList[i], AllOldPreviewFolder.ToArray(), ExtApp.thisApp.sl);
                    }
                    #endregion
                }
                else if (request == SolveRequest.SolveLot)
                {
                    // Lot solves are handed entirely to SolveLotStrategy, which receives the
                    // application, dn and the multiple-project progress object. The strategy is
                    // awaited, so the rest of Execute runs after it completes.
                    var strategy = new SolveLotStrategy();
                    await strategy.Execute(app, dn, SolveMultipleProjectsProgress);
                }
            }
            catch (Exception ex)
            {
                // Reached for exceptions the branch handlers did not catch, including failures
                // after an await. Only the two warning flags are reset here; RollBackFailures and
                // the progress objects keep whatever state the failing branch left.
                ProjectData.SetProjectError(ex);
                var lastError = ex;
                ExtApp.thisApp.IgnoreWarnings = false;
                ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                Logger.LogCritical($"Error in {nameof(SolveHandler)}.Execute", lastError);
                ProjectData.ClearProjectError();
            }
            // Runs after a branch completes normally or after the outer catch. A branch that
            // returns early skips this reset and leaves the log in whatever state it had.
            ExtApp.thisApp.sl = null;
        }
    }
}
