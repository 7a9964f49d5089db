using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.ViewModels;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
    public partial class SolveHandler : IExternalEventHandler
    {
        /// <summary>
        /// Because this is async void, the method returns to Revit at the first await that does not
        /// complete synchronously. This happens in the mirror process, the multi-family unit solves
        /// and the lot strategy. Code after that point keeps running later, and exceptions from it
        /// reach only the outer catch at the bottom.
        /// </summary>
        public async void Execute(UIApplication app)
        {
            // Every request is logged by name first, so each entry in the log can be matched to
            // the branch that produced it.
            Logger.LogInfo($"{nameof(SolveHandler)}.{request.ToString()}");

            // An open active document is required. These lines run before the try block, so a
            // failure here does not reach the outer catch.
            UIApplication uiApp = app.ActiveUIDocument.Application;
            UIDocument uiDoc = app.ActiveUIDocument;
            Document currDoc = uiDoc.Document;
            // projDir is the root for everything written below: SolveHistory.xml, the
            // solved-category and option-set folders, and the log written by WriteSolveLog.
            DirectoryInfo projDir = GarbeRenDefaults.GetProjectDir(currDoc);
            // With no spec file the defaults from a new ProjectSettings apply. Otherwise the
            // settings are read from lspecFile, and their IgnoreWarningsWithoutResolutions value
            // is copied onto ExtApp.thisApp for the preview, active-project and multiple-projects
            // solves.
            var projSet = new ProjectSettings();
            if (!string.IsNullOrEmpty(lspecFile))
                projSet = GarbeRenXml.GetProjectSettings(lspecFile);

            // Only the multi-family branches use this context. It is passed to
            // SolveMultiFamilyUnit and AssembleStripDrawing so they work on the same app,
            // document, project folder and settings as the handler.
            var solveContext = new MultiFamilySolveContext
            {
                App = app,
                UiApp = uiApp,
                Doc = currDoc,
                ProjectDir = projDir,
                Settings = projSet
            };

            // No branch reassigns this value. The in-place, partial and reverse solves receive the
            // empty string unchanged.
            string solvedFilePath = "";
            // This list stays null unless the run is a cloud run with a token. Each branch adds to
            // it only when both CloudModel_isComplete and useVersionLimit are true, so the null is
            // never dereferenced on a local run.
            List<string> folderPathsToCleanup = null;
            bool useVersionLimit = false;
            // The cloud path needs both a current token and the CloudModel flag. For example, a
            // token with CloudModel false gives false, and every branch then saves locally,
            // exports FBX/IFC locally and uploads nothing. The multi-family branches later
            // overwrite this flag from each unit's result.
            bool CloudModel_isComplete = TokenHandler.CurrentToken != null && CloudModel;
            if (CloudModel_isComplete)
            {
                // The version limit setting is read only for cloud runs. It controls whether
                // folder ids are collected for PerformVersionLimitCleanup.
                useVersionLimit = GarbeRenXml.GetAutodeskDocsEnableVersionLimitSettings(lspecFile);
                folderPathsToCleanup = new List<string>();
            }

            // Backup folder names to spare from DeleteUnusedBackupFolders. Non-workshared
            // documents opened below add their title plus "_backup". The option-set branch
            // replaces this list for each set.
            List<string> filesToAvoidBackupCleanUp = new List<string>();

            try
            {
                #region Preview Solve
                // Preview solves the current model inside a TransactionGroup that is rolled back
                // after the results dialog closes, so the model is left as it was.
                if (request == SolveRequest.PreviewSolve)
                {
                    // Starting Out - Initialize log and things needed
                    ExtApp.thisApp.sl = new SolveLog(request);
                    // ProcessProjectFile fills this list through its ref parameter. Only the first
                    // entry is used, as the solve properties passed to SolveProject.
                    List<SolveItems> solveItems = new List<SolveItems>();

                    // 1. Prepare the model
                    try
                    {
                        ProcessProjectFile(null, currDoc, app, ref solveItems);
                    }
                    catch (Exception ex)
                    {
                        // A failure while preparing the model stops the preview before any view,
                        // transaction or warning flag has been touched, so clearing the log and
                        // returning is all the cleanup needed.
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while preparing the model"));
                        Logger.LogDebug("Failed to prepare model. Exception: " + ex.Message);
                        Logger.LogWarning(ex);
                        MessageBox.Show("An error occurred while preparing the model: " + ex.Message + "\r\n\r\n", "GarbeRen - Solve Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                        ExtApp.thisApp.sl = null;
                        return;
                    }

                    var solveProps = solveItems.FirstOrDefault();
                    if (solveProps == null)
                    {
                        // When preparation produced no entries there is nothing to solve with. The
                        // failure goes into the log and the branch ends before any transaction
                        // starts.
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "No document information available"));
                        return;
                    }

                    // 2. Solve project
                    ExtApp.thisApp.RollBackFailures = false;
                    // The project setting applies only for this preview and is reset to false
                    // after the transaction group is rolled back.
                    ExtApp.thisApp.IgnoreWarningsWithoutResolutions = projSet.IgnoreWarningsWithoutResolutions;

                    // The view active now is restored after the solve, which switches to the
                    // primary solve view.
                    View currView = currDoc.ActiveView;

                    // List of IDs of open views
                    List<ElementId> viewsToBeAutoOpen = new List<ElementId>();
                    // Open views are recorded before the solve so that views the solve opens can
                    // be closed afterwards, leaving the user's original views in place.
                    foreach (UIView uiView in uiDoc.GetOpenUIViews())
                    {
                        viewsToBeAutoOpen.Add(uiView.ViewId);
                    }

                    // get the revit links and any data about the links
                    ObservableCollection<RevitLinkModel> revitLinkList = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(currDoc));
                    List<LinkedFileOpt> linkedOpts = OptionTools.GetLinkedFileOptions(currDoc, null);

                    // Every transaction committed inside this group, including the scope-box
                    // transaction below, is undone by tg.RollBack once the preview dialog closes.
                    using (TransactionGroup tg = new TransactionGroup(currDoc, "Preview Solve"))
                    {
                        tg.Start();

                        // The ALWAYS selection, and MIRROR when Mirror is set, are added to
                        // OptSels, the list the solve and the scope-box rule checks are evaluated
                        // against.
                        OptSels.Add(new OptSel("ALWAYS", "Always", false));
                        if (Mirror)
                            OptSels.Add(new OptSel("MIRROR", "", false));

                        // The primary solve view id is stored in a project setting schema. That
                        // view is activated so that the solve runs with it as the active view.
                        ElementId primaryViewId = SettingTools.GetElemIdProjectSetting(currDoc, SchemaProvider.PrimarySolveViewSchema());
                        app.ActiveUIDocument.ActiveView = (View)currDoc.GetElement(primaryViewId);

                        // With no scope-box options the whole project is solved. Otherwise only
                        // the scope-box options are solved, inside their own transaction.
                        if (ScopeBoxOpts == null)
                        {
                            try
                            {
                                // Exceptions from the project solve are only shown and logged. The
                                // branch then goes on to restore views, write the log and show the
                                // dialog, and the group is still rolled back.
                                SolveTools.SolveProject(currDoc, lspecFile, OptSels, Mirror, false, null, null, null, true, false, null, app, solveProps);
                            }
                            catch (Exception ex)
                            {
                                MessageBox.Show("An error occurred while executing Preview Solve. The error has been logged for further investigation.");
                                Logger.LogWarning(ex);
                            }
                        }
                        else
                        {
                            // SolveTrueScopeBoxOptions fills this list with ids, and they become
                            // the UI selection after the transaction.
                            List<ElementId> vpIdsForSelection = new List<ElementId>();

                            // The selection is cleared first, so elements selected before the
                            // solve are not left selected while scope boxes change.
                            uiDoc.Selection.SetElementIds(new List<ElementId>());
                            using (Transaction tr = new Transaction(currDoc, "Solve Scope Boxes"))
                            {
                                try
                                {
                                    tr.Start();

                                    //importantly, filter scope box list by their conditions!
                                    List<ScopeBoxOpt> falseScopeBoxOpts = new List<ScopeBoxOpt>();
                                    List<ScopeBoxOpt> trueScopeBoxOpts = new List<ScopeBoxOpt>();

                                    // A scope box goes to the true list if at least one of its
                                    // conditions' rules is satisfied by OptSels. For example,
                                    // conditions A and B with only B satisfied go to the true
                                    // list. A scope box with no conditions at all, or with none
                                    // satisfied, goes to the false list.
                                    foreach (var sb in ScopeBoxOpts)
                                    {
                                        var conditions = sb.Conditions.Where(sboc => OptionRule.SolveRule(OptSels, sboc.Rule));
                                        if (conditions.Count() > 0)
                                            trueScopeBoxOpts.Add(sb);
                                        else
                                        {
                                            falseScopeBoxOpts.Add(sb);
                                        }
                                    }

                                    // Option labels and master set views are deleted before any
                                    // scope-box solve, so the solves start without leftovers from
                                    // an earlier run.
                                    OptionLabelTools.DeleteAllOptionLabels(currDoc);
                                    ProjectTools.DeleteMasterSetViews(currDoc, true);

                                    // False options are handled in two passes. The primary pass
                                    // runs first, then every scope box it deleted is dropped, and
                                    // the survivors get empty element lists before
                                    // SolveFalseScopeBoxOptions runs.
                                    if (falseScopeBoxOpts.Count > 0)
                                    {
                                        SolveTools.SolvePrimaryFalseScopeBoxOptions(currDoc, OptSels, falseScopeBoxOpts);

                                        // The loop walks a ToList copy so entries can be removed
                                        // from the list while iterating. A scope box whose
                                        // IsValidObject is false was deleted by the previous pass
                                        // and must not be touched again.
                                        foreach (var sb in falseScopeBoxOpts.ToList())
                                        {
                                            if (!sb.ScopeBox.IsValidObject)
                                                falseScopeBoxOpts.Remove(sb);
                                            else
                                                sb.Elems = new List<Element>();
                                        }
                                        SolveTools.SolveFalseScopeBoxOptions(currDoc, OptSels, falseScopeBoxOpts);

                                        // The false-option passes can also delete scope boxes that
                                        // belong to true options, so the true list is pruned and
                                        // reset here too. When there are no false options this
                                        // pruning is skipped.
                                        foreach (var sb in trueScopeBoxOpts.ToList())
                                        {
                                            if (!sb.ScopeBox.IsValidObject)
                                                trueScopeBoxOpts.Remove(sb);
                                            else
                                                sb.Elems = new List<Element>();
                                        }
                                    }

                                    // True options are solved last, against the model the
                                    // false-option passes left. The viewport ids this solve
                                    // collects become the UI selection afterwards.
                                    if (trueScopeBoxOpts.Count > 0)
                                        SolveTools.SolveTrueScopeBoxOptions(currDoc, OptSels, trueScopeBoxOpts, vpIdsForSelection, false);

                                    // The commit sits inside the try. An exception skips it, and
                                    // the using block disposes the transaction uncommitted.
                                    tr.Commit();
                                }
                                catch (Exception ex)
                                {
                                    // A scope-box failure marks the preview log as failed but does
                                    // not stop the preview. The selection, view restore and dialog
                                    // still follow.
                                    ExtApp.thisApp.sl.Failed = true;
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error solving project : " + ex.Message));
                                    Logger.LogError("Execute", ex);
                                }
                            }
                            // The selection is applied even after a failure, using whatever ids
                            // were collected before it.
                            uiDoc.Selection.SetElementIds(vpIdsForSelection);
                        }

                        try
                        {
                            // Restoring the original view is attempted inside its own try, because
                            // a failure here should only be logged and must not stop the dialog
                            // from being shown.
                            app.ActiveUIDocument.ActiveView = currView;
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }

                        // Close any views that weren't open before
                        IList<UIView> uiViews = app.ActiveUIDocument.GetOpenUIViews();

                        // Any view that was not open before the solve is closed, except the active
                        // one. For example, if A and B were open and the solve left A, B, C and D
                        // open with A active, C and D are closed. The loop walks a ToList copy so
                        // closing views does not change the collection being enumerated.
                        foreach (var uiView in uiViews.ToList())
                        {
                            if (uiView.ViewId != currDoc.ActiveView.Id)
                            {
                                var viewsOfInterest = viewsToBeAutoOpen.Where(id => id == uiView.ViewId);
                                if (viewsOfInterest.Count() < 1)
                                    uiView.Close();
                            }
                        }


                        //3. Write Log & Show Results

                        SolveProjectProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveProjectProgress.StartTime);
                        // The elapsed time was taken from StartTime on the line above. StartTime
                        // is then set to MinValue and IsSolving cleared, so the progress object
                        // reads as idle.
                        SolveProjectProgress.StartTime = DateTime.MinValue;
                        SolveProjectProgress.IsSolving = false;

                        // Write Log

                        SolveLog sl = ExtApp.thisApp.sl;
                        // The preview log records the solve inputs. SolvedFilePath is "N/A"
                        // because a preview saves no file.
                        sl.ProjectFileName = Path.GetFileNameWithoutExtension(currDoc.PathName);
                        sl.SolvedFilePath = "N/A";
                        sl.User = Environment.UserName;
                        sl.SelectedOptions = new ObservableCollection<OptSel>(OptSels);
                        sl.ExportFBX = ExportFBX;
                        sl.ExportIFC = ExportIFC;
                        sl.ExportXray = ExportXray;
                        sl.Mirror = Mirror;
                        sl.ExecuteRoutines = ExecRoutines;
                        // The history entry goes into SolveHistory.xml directly under the project
                        // folder.
                        sl.UpdateSolveHistory(projDir.FullName + "\\SolveHistory.xml");

                        // Show Dialog
                        PreviewSolvedProject pw = new PreviewSolvedProject(lspecFile, currDoc, currDoc.ActiveView, OptSels);
                        // The dialog's owner is set to Revit's main window handle so the WPF
                        // window is modal over Revit. ShowDialog blocks until the user closes it,
                        // so the solved state stays visible until then.
                        WindowInteropHelper helper = new WindowInteropHelper(pw);
                        helper.Owner = uiApp.MainWindowHandle;
                        pw.ShowDialog();

                        // The rollback happens only after the dialog closes. Everything the
                        // preview solve changed is undone here.
                        tg.RollBack();
                    }

                    // The warning setting copied from the project settings is switched back off,
                    // and the progress window closes.
                    ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                    SolveProjectProgress.Close();
                }
                #endregion Preview Solve

                #region Solve In Place
                else if (request == SolveRequest.SolveInPlace)
                {
                    try
                    {
                        // The in-place solve changes currDoc directly, with both warning flags
                        // suppressed for its duration and RollBackFailures off.
                        ExtApp.thisApp.RollBackFailures = false;
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
                        ExtApp.thisApp.IgnoreWarnings = true;

                        // The solve receives the 3D and plan view choices and the unchanged empty
                        // solvedFilePath.
                        SolveTools.SolveInPlace(uiApp, currDoc, lspecFile, OptSels, ThreeD, ThreeDActiveView, ThreeDSelViews, ThreeDAndPlans, ViewPlans, solvedFilePath);

                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                        ExtApp.thisApp.IgnoreWarnings = false;

                        // Progress timing is completed only on success. The catch below clears
                        // StartTime and IsSolving but leaves ElapsedTime as it was.
                        SolveInPlaceProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveInPlaceProgress.StartTime);
                        SolveInPlaceProgress.StartTime = DateTime.MinValue;
                        SolveInPlaceProgress.IsSolving = false;

                        // MarkBadGroups runs after a successful in-place solve, on the same
                        // document.
                        MarkBadGroups(currDoc);
                    }
                    catch (Exception ex)
                    {
                        // On failure both warning flags are cleared here, before the message box,
                        // so later Revit warnings are not suppressed.
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                        ExtApp.thisApp.IgnoreWarnings = false;
                        SolveInPlaceProgress.StartTime = DateTime.MinValue;
                        SolveInPlaceProgress.IsSolving = false;
                        MessageBox.Show("An error occurred while executing Solve In Place. The error has been logged for further investigation.");
                        Logger.LogWarning(ex);
                    }
                }
                #endregion Solve In Place

                #region Solve In Place Partial
                else if (request == SolveRequest.SolveInPlacePartial)
                {
                    try
                    {
                        // The partial solve works like the in-place solve but on the elements in
                        // SelElems, and it uses its own progress object.
                        ExtApp.thisApp.RollBackFailures = false;
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
                        ExtApp.thisApp.IgnoreWarnings = true;

                        // SelElems takes the place of OptSels in this call. Apart from that it
                        // matches the in-place call.
                        SolveTools.SolveInPlacePartial(uiApp, currDoc, lspecFile, SelElems, ThreeD, ThreeDActiveView, ThreeDSelViews, ThreeDAndPlans, ViewPlans, solvedFilePath);

                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                        ExtApp.thisApp.IgnoreWarnings = false;


                        // Timing and the idle state are set on SolveInPlaceProgressPartial, not on
                        // the full in-place progress object.
                        SolveInPlaceProgressPartial.ElapsedTime = DateAndTime.Now.Subtract(SolveInPlaceProgressPartial.StartTime);
                        SolveInPlaceProgressPartial.StartTime = DateTime.MinValue;
                        SolveInPlaceProgressPartial.IsSolving = false;

                        // Bad groups are marked after the partial solve too.
                        MarkBadGroups(currDoc);
                    }
                    catch (Exception ex)
                    {
                        // The failure path clears the same flags and progress state as the
                        // in-place catch.
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                        ExtApp.thisApp.IgnoreWarnings = false;
                        SolveInPlaceProgressPartial.StartTime = DateTime.MinValue;
                        SolveInPlaceProgressPartial.IsSolving = false;
                        MessageBox.Show("An error occurred while executing Solve In Place Partial. The error has been logged for further investigation.");
                        Logger.LogWarning(ex);
                    }
                }
                #endregion Solve In Place Partial

                #region Reverse Solve
                else if (request == SolveRequest.ReverseSolve)
                {
                    try
                    {
                        // The reverse solve also runs on currDoc with warnings suppressed. Unlike
                        // the other in-place variants it takes no options or view choices, and it
                        // is not followed by MarkBadGroups.
                        ExtApp.thisApp.RollBackFailures = false;
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
                        ExtApp.thisApp.IgnoreWarnings = true;

                        SolveTools.ReverseSolveInPlace(uiApp, currDoc, solvedFilePath);

                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                        ExtApp.thisApp.IgnoreWarnings = false;

                        // The reverse solve has its own progress object, which is finalized the
                        // same way as the others.
                        ReverseSolveInPlaceProgress.ElapsedTime = DateAndTime.Now.Subtract(ReverseSolveInPlaceProgress.StartTime);
                        ReverseSolveInPlaceProgress.StartTime = DateTime.MinValue;
                        ReverseSolveInPlaceProgress.IsSolving = false;
                    }
                    catch (Exception ex)
                    {
                        // On failure the flags are cleared and the progress is marked idle, with
                        // no elapsed time recorded.
                        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                        ExtApp.thisApp.IgnoreWarnings = false;
                        ReverseSolveInPlaceProgress.StartTime = DateTime.MinValue;
                        ReverseSolveInPlaceProgress.IsSolving = false;
                        MessageBox.Show("An error occurred while executing Reverse Solve. The error has been logged for further investigation.");
                        Logger.LogWarning(ex);
                    }
                }
                #endregion Reverse Solve

                #region Solve Active Project
                else if (request == SolveRequest.SolveActiveProject)
                {
                    // Solve Active Project opens the separate solved copy at SolveFilePath,
                    // repoints its links, solves, exports and saves it, then restores the current
                    // document's links.
                    List<SolveItems> solveItems = new List<SolveItems>();
                    // The log is created before preparation so that a preparation failure can be
                    // recorded on it.
                    ExtApp.thisApp.sl = new SolveLog(request);

                    try
                    {
                        // The current document, not the solved copy, is prepared. The solve
                        // properties it yields are used later when solving the copy.
                        ProcessProjectFile(null, currDoc, app, ref solveItems);
                    }
                    catch (Exception ex)
                    {
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while preparing the model"));
                        Logger.LogDebug("Failed to prepare model. Exception: " + ex.Message);
                        Logger.LogWarning(ex);
                        MessageBox.Show("An error occurred while preparing the model: " + ex.Message + "\r\n\r\n", "GarbeRen - Solve Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                        ExtApp.thisApp.sl = null;
                        return;
                    }

                    // When preparation produced nothing, the branch stops before any link is
                    // unloaded or file opened.
                    var solveProps = solveItems.FirstOrDefault();
                    if (solveProps == null)
                    {
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "No document information available"));
                        return;
                    }

                    // Sibling solved models are expected in projDir's solved-category folder.
                    // Relative links in the solved copy are repointed there.
                    DirectoryInfo solvedPath = new DirectoryInfo(projDir.FullName + "\\" + GarbeRenDefaults.SolvedCategory);

                    // External top-level links in the current document are unloaded so their files
                    // are not held while the solved copy is opened and its links are reloaded. The
                    // loop near the end reloads the links still reported as Unloaded.
                    FilteredElementCollector links = new FilteredElementCollector(currDoc);
                    links.OfClass(typeof(RevitLinkType));
                    foreach (RevitLinkType link in links)
                    {
                        if (link.IsExternalFileReference() && !link.IsNestedLink)
                            link.Unload(null);
                    }

                    // The active view id is kept as a number so it can be looked up in the solved
                    // copy later. That lookup relies on the copy holding a view with the same id.
                    long openAV = currDoc.ActiveView.Id.Value;

                    // List of IDs of open views
                    List<long> viewsToBeAutoOpen = new List<long>();
                    foreach (UIView uiView in uiDoc.GetOpenUIViews())
                    {
                        viewsToBeAutoOpen.Add(uiView.ViewId.Value);
                    }

                    // Open Solved Project and update references
                    Document projectDoc = null;
                    // Cloud or workshared models are opened through OpenAndDetachIfWorkshared.
                    // Local non-workshared ones are opened and activated with
                    // SafelyOpenAndActivateSolveDocument. A cancel or an error leaves projectDoc
                    // null.
                    if (currDoc.IsModelInCloud || currDoc.IsWorkshared)
                    {
                        try
                        {
                            // The cloud flag of the current document is passed on to the open
                            // call.
                            projectDoc = SolveTools.OpenAndDetachIfWorkshared(app, SolveFilePath, currDoc.IsModelInCloud);
                        }
                        catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
                        {
                            Logger.LogWarning("User canceled the operation while opening the solved model. Exception: " + ex.Message);
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show("An error occurred while opening the solved model. The error has been logged for further investigation.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                            Logger.LogWarning(ex);
                        }
                    }
                    else
                    {
                        // A null UI document means the solved file could not be opened, and the
                        // null check below then ends the branch.
                        UIDocument uiSolveDoc = SolveTools.SafelyOpenAndActivateSolveDocument(app, SolveFilePath);
                        if (uiSolveDoc != null)
                            projectDoc = uiSolveDoc.Document;
                    }

                    // Without a solved document nothing more can run. The branch returns with the
                    // log marked failed.
                    if (projectDoc == null)
                    {
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Failed to open the solved model: " + SolveFilePath));
                        Logger.LogWarning(string.Format("Failed to open solved model '{0}'. Aborting solve.", SolveFilePath));
                        return;
                    }

                    // A non-workshared solved copy keeps the backup folder named after its title
                    // plus "_backup" out of the backup cleanup at the end of the branch.
                    if (!projectDoc.IsWorkshared)
                        filesToAvoidBackupCleanUp.Add(projectDoc.Title + "_backup");

                    // Update links in Solved file
                    FilteredElementCollector links2 = new FilteredElementCollector(projectDoc);
                    // Only top-level external links with relative paths are repointed.
                    // Absolute-path links keep their current target.
                    links2.OfClass(typeof(RevitLinkType));
                    foreach (RevitLinkType link in links2)
                    {
                        if (!link.IsExternalFileReference() || link.IsNestedLink) continue;

                        ExternalFileReference linkFileRef = link.GetExternalFileReference();
                        // For a relative link the target becomes the solved sibling in solvedPath.
                        // A link already named with the solved suffix is loaded by its own name.
                        // Otherwise ".rvt" is replaced by the suffix plus ".rvt": a link named
                        // "Core.rvt" loads solvedPath\Core plus suffix plus ".rvt".
                        if (linkFileRef.PathType == PathType.Relative)
                        {
                            string extModelPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(linkFileRef.GetAbsolutePath());
                            string extModelName = Path.GetFileNameWithoutExtension(extModelPath);
                            if (extModelName.EndsWith(GarbeRenDefaults.SolvedExtension))
                                extModelName = extModelName.Substring(0, extModelName.LastIndexOf(GarbeRenDefaults.SolvedExtension));

                            string projectFilePath = "";
                            if (extModelPath.Contains(GarbeRenDefaults.SolvedExtension + ".rvt"))
                            {
                                projectFilePath = solvedPath.FullName + "\\" + link.Name;
                            }
                            else
                            {
                                projectFilePath = solvedPath.FullName + "\\" + link.Name.Replace(".rvt", GarbeRenDefaults.SolvedExtension + ".rvt");
                            }
                            try
                            {
                                // A failed LoadFrom, for example when the sibling has not been
                                // solved yet, is only logged, and the link keeps its previous
                                // target.
                                link.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(projectFilePath), null);
                            }
                            catch (Exception ex)
                            {
                                Logger.LogWarning(ex);
                            }
                        }
                    }

                    // Finally, solve the solved project
                    ExtApp.thisApp.RollBackFailures = false;
                    // Warning handling for the solve follows the project setting and is reset to
                    // false after the post-solve routines.
                    ExtApp.thisApp.IgnoreWarningsWithoutResolutions = projSet.IgnoreWarningsWithoutResolutions;
                    SolveTools.SolveProject(projectDoc, lspecFile, OptSels, Mirror, ExecRoutines, null, null, null, false, false, null, app, solveProps);

                    // Mirroring is awaited, so everything after this point runs after the mirror
                    // process finishes.
                    if (Mirror)
                    {
                        await SolveTools.Exec_MirrorProcess(projectDoc, uiApp, lspecFile);
                    }

                    // Post-solve routines run after mirroring, so they see the mirrored model when
                    // Mirror is set.
                    if (ExecRoutines)
                        SolveTools.Exec_SolveRoutinePhase_PostSolve_PostMirror(lspecFile, projectDoc, OptSels);

                    ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;

                    // Export Files
                    var solvedUIDoc = new UIDocument(projectDoc);

                    // solveFile sets the folder used for local exports. On a cloud run with a
                    // token it points to solvedPath with the document's title instead.
                    // origSolveFile keeps the path that was opened and is used for the upload
                    // item, the cleanup id, backup cleanup, the log and the deletion of temporary
                    // files.
                    var solveFile = new FileInfo(SolveFilePath);
                    var origSolveFile = solveFile;
                    if (currDoc.IsModelInCloud && CloudModel_isComplete)
                        solveFile = new FileInfo(solvedPath.FullName + "\\" + projectDoc.Title + ".rvt");

                    try
                    {
                        // The Xray export is written as XML next to solveFile, named after the
                        // solved document's file name. Its failure goes into the log without
                        // marking the solve failed.
                        if (ExportXray && SettingTools.IsXrayInstalled())
                        {
                            Document doc = solvedUIDoc.Document;
                            SolveTools.XrayCollect(doc, solveFile.DirectoryName + "\\" + Path.GetFileNameWithoutExtension(doc.PathName) + ".xml", null, projSet);
                        }
                    }
                    catch (Exception ex)
                    {
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error exporting Pipeline Connect : " + ex.Message));
                        Logger.LogWarning(ex);
                    }

                    // FBX and IFC exports run locally only when this is not a cloud run with a
                    // token. On such a run the export flags travel in the queued SolveRevitItem
                    // instead.
                    bool shouldGatherUploadPropertiesNextSolve = (currDoc.IsModelInCloud && CloudModel_isComplete);
                    if (!shouldGatherUploadPropertiesNextSolve)
                    {
                        if (ExportFBX)
                            SolveTools.ExportFBXViews(solvedUIDoc.Document, solveFile);

                        if (ExportIFC)
                            SolveTools.ExportIFCViews(solvedUIDoc.Document, solveFile);
                    }

                    // Make sure that the document in non-active because the following might fail, e.g. if a view is template
                    try
                    {
                        // The id recorded from the current document's active view is reused to
                        // pick the matching view in the solved copy. Failure only logs, and the
                        // views are still closed below.
                        app.ActiveUIDocument.ActiveView = (View)projectDoc.GetElement(new ElementId(openAV));
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }

                    // Close Old Views

                    var activeView = app.ActiveUIDocument.ActiveView;
                    // Every open view except the active one is closed before saving.
                    IList<UIView> uiViews = app.ActiveUIDocument.GetOpenUIViews();

                    foreach (var uiView in uiViews)
                    {
                        if (uiView.ViewId != activeView.Id)
                        {
                            uiView.Close();
                        }
                    }

                    try
                    {
                        // SaveAs the solved file - or just save for non-workshared files
                        try
                        {
                            // Workshared or cloud-origin documents are saved with SaveAs to
                            // SolveFilePath, overwriting any existing file. A local non-workshared
                            // copy is saved where it was opened. A save failure is logged but not
                            // marked failed, and the close step still runs.
                            if (projectDoc.IsWorkshared || currDoc.IsModelInCloud)
                            {
                                var saOpts = new SaveAsOptions();
                                saOpts.OverwriteExistingFile = true;
                                projectDoc.SaveAs(SolveFilePath, saOpts);
                            }
                            else
                            {
                                projectDoc.Save();
                            }
                        }
                        catch (Exception ex)
                        {
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while saving the solved model"));
                            Logger.LogDebug("Failed to save document. Exception: " + ex.Message);
                            Logger.LogWarning(ex);
                        }

                        // Reset model - detach and reopen
                        if (projectDoc.IsWorkshared)
                        {
                            // The active view's UniqueId is captured before closing, because the
                            // document is invalid afterwards. After the reopen it is used to
                            // activate the same view.
                            var workshareFile = projectDoc.ActiveView.UniqueId;

                            try
                            {
                                // The workshared solved document is closed and, on local runs,
                                // reopened. A failed close only adds a message, and the reopen is
                                // still tried.
                                SolveTools.CloseCurrentDocument(app, currDoc, projectDoc, false);
                            }
                            catch (Exception ex)
                            {
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while closing the solved model"));
                                Logger.LogDebug("Failed to close model. Exception: " + ex.Message);
                                Logger.LogWarning(ex);
                            }

                            if (!CloudModel_isComplete)
                            {
                                // Cloud runs with a token skip the reopen. Otherwise the solved
                                // file is reopened, and a null result is only logged because the
                                // save above has already happened.
                                UIDocument uiSolvedDoc = SolveTools.SafelyOpenAndActivateSolveDocument(app, SolveFilePath, currDoc.IsModelInCloud);
                                if (uiSolvedDoc != null)
                                    projectDoc = uiSolvedDoc.Document;
                                else
                                {
                                    Logger.LogWarning(string.Format("Failed to reopen solved model '{0}' after workshared close-reopen cycle. The solved file has been saved successfully.", SolveFilePath));
                                }

                                // make the view opened the same
                                ActivateMatchingView(uiSolvedDoc, workshareFile);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Exceptions that the inner save and close handlers did not catch mark the
                        // log failed. Revit API context exceptions are logged as warnings and
                        // others as errors.
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error saving solved project: " + ex.Message));
                        if (Logger.IsRevitApiContextException(ex))
                            Logger.LogWarning(ex);
                        else
                            Logger.LogError("Execute", ex);
                    }

                    // Reload the project's links that were unloaded above
                    foreach (RevitLinkType link in links)
                    {
                        // Only links still reported as Unloaded are reloaded, so links that were
                        // never unloaded or are already back are left alone. Each reload failure
                        // is logged and the loop continues.
                        if (link.IsExternalFileReference() && !link.IsNestedLink && link.GetExternalFileReference().GetLinkedFileStatus() == LinkedFileStatus.Unloaded)
                        {
                            try
                            {
                                link.Reload();
                            }
                            catch (Exception ex)
                            {
                                Logger.LogWarning(ex);
                            }
                        }
                    }

                    // Queue the solved project for upload to Autodesk Docs if needed
                    bool save_isComplete = currDoc.IsModelInCloud && !CloudModel_isComplete;
                    // save_isComplete means a cloud model with no token. The item is enqueued,
                    // then the front entry is dequeued and serialized to file, so an empty queue
                    // ends up unchanged and the new item is persisted. With a token the item stays
                    // queued for ExportSolvedCloudModel below.
                    if (save_isComplete || CloudModel_isComplete)
                    {
                        SolveRevitItem solveItem = new SolveRevitItem(request, lspecFile, solveFile, origSolveFile, Mirror, ExportFBX, ExportIFC);
                        APSTools.CloudModelUploadList.Enqueue(solveItem);
                        if (save_isComplete)
                        {
                            SolveRevitItem solveRvtItem = APSTools.CloudModelUploadList.Dequeue();
                            solveRvtItem.SerializeObjectToFile();
                        }

                        // Cleanup folder ids are collected without duplicates, so each folder is
                        // pruned once by PerformVersionLimitCleanup.
                        if (CloudModel_isComplete && useVersionLimit)
                        {
                            string id = SolveTools.GetCleanupFolderId(lspecFile, origSolveFile);
                            if (!folderPathsToCleanup.Contains(id))
                                folderPathsToCleanup.Add(id);
                        }
                    }

                    // Upload to Autodesk Docs if needed
                    if (CloudModel_isComplete)
                    {
                        // The cloud finish runs in order: export the queued Revit models, upload
                        // the other output files with Xray included only when it was requested and
                        // installed, then apply the version limit to the collected folders.
                        SolveTools.ExportSolvedCloudModel(lspecFile, app, currDoc, null, false, null);
                        bool wantXray = ExportXray && SettingTools.IsXrayInstalled();
                        SolveTools.UploadNonRevitFiles(app, lspecFile, projDir, true, null, wantXray);
                        SolveTools.PerformVersionLimitCleanup(lspecFile, folderPathsToCleanup);
                    }


                    // The progress state is finalized before the backup cleanup and log writing
                    // that follow.
                    SolveProjectProgress.IsSolving = false;

                    SolveProjectProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveProjectProgress.StartTime);
                    SolveProjectProgress.StartTime = DateTime.MinValue;

                    // Backup folders next to the solved file are cleaned up, except those named in
                    // filesToAvoidBackupCleanUp.
                    DirectoryInfo[] projectDBDirs = origSolveFile.Directory.GetDirectories();
                    SolveTools.DeleteUnusedBackupFolders(filesToAvoidBackupCleanUp, projectDBDirs, ExtApp.thisApp.sl);

                    // Write Log
                    SolveTools.WriteSolveLog(projDir, null, new RevitProjectFile { FileName = Path.GetFileNameWithoutExtension(currDoc.PathName) }, origSolveFile, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, false);

                    // The pattern needs an extra dotted segment between the solved suffix and
                    // ".rvt", such as the suffix followed by ".0001.rvt". The solved file itself,
                    // ending in the suffix plus ".rvt", does not match. Each file that cannot be
                    // deleted is logged and skipped.
                    foreach (FileInfo file in origSolveFile.Directory.GetFiles("*" + GarbeRenDefaults.SolvedExtension + ".*.rvt"))
                    {
                        try
                        {
                            file.Delete();
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }
                }
                #endregion Solve Active Project

                #region Solve Multi Family
                else if (request == SolveRequest.SolveMultiFamily)
                {
                    // For each of the selected units, solve then run routines and save.
                    var unitModels = new List<MultiFamilyUnit>();

                    // Each unit either reuses a previously solved .rvt, which is copied, opened
                    // and measured, or is solved by SolveMultiFamilyUnit. Every unit that succeeds
                    // adds one entry to unitModels for assembly.
                    foreach (var unit in Units)
                    {
                        // The handler-level export flags are overwritten from each unit in turn,
                        // so after the loop they hold the last unit's choices.
                        ExportXray = unit.IsConnect;
                        ExportFBX = unit.IsFBX;
                        ExportIFC = unit.IsIFC;

                        // A previously solved project is not solved again. It is copied into
                        // JobLocation\JobName, opened only to measure its width, and closed.
                        if (unit.IsUsePreviouslySolvedProject)
                        {
                            // Conditional steps: user picked a previously solved .rvt as the unit
                            var m = new MultiFamilyUnit();
                            // The unit name is the title with every occurrence of
                            // UnitSettingsSuffix removed, plus ".rvt". It is both the copied
                            // file's name and the name the assembly uses.
                            m.UnitName = unit.UnitTitle.Replace(UnitSettingsSuffix, "") + ".rvt";
                            string dir = Path.Combine(GeneralInfo.JobLocation, GeneralInfo.JobName);
                            if (!Directory.Exists(dir))
                                Directory.CreateDirectory(dir);

                            FileInfo fileInfo = new FileInfo(unit.ProjectFile);
                            try
                            {
                                // The copy overwrites any earlier file of that name, and the
                                // read-only attribute is cleared so the file can be opened and
                                // saved. A copy failure is only logged, and opening then tries
                                // whatever is already at that path.
                                fileInfo.CopyTo(Path.Combine(dir, m.UnitName), true);
                                FileTools.ClearReadOnlyAttribute(Path.Combine(dir, m.UnitName));
                            }
                            catch (Exception ex)
                            {
                                Logger.LogWarning(ex);
                            }
                            // The SolveFilePath field is overwritten with the unit's copied file.
                            // It keeps the last unit's path after the branch ends.
                            SolveFilePath = Path.Combine(dir, m.UnitName);

                            Document settingsDoc = null;
                            ExtApp.thisApp.RollBackFailures = false;
                            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
                            ExtApp.thisApp.IgnoreWarnings = true;
                            // Each previously solved unit gets a fresh log and runs with warnings
                            // suppressed while its copy is opened.
                            ExtApp.thisApp.sl = new SolveLog(request);

                            // This follows the current document: cloud or workshared goes through
                            // detach-and-open, otherwise the file is opened and activated. Here
                            // the cloud flag passed to the open call is always false.
                            if (currDoc.IsModelInCloud || currDoc.IsWorkshared)
                            {
                                try
                                {
                                    settingsDoc = SolveTools.OpenAndDetachIfWorkshared(app, SolveFilePath, false);
                                }
                                catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
                                {
                                    Logger.LogWarning("User canceled the operation while opening the solved model. Exception: " + ex.Message);
                                }
                                catch (Exception ex)
                                {
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while opening the solved model"));
                                    Logger.LogWarning(ex);
                                }
                            }
                            else
                            {
                                UIDocument uiSettings = SolveTools.SafelyOpenAndActivateSolveDocument(app, SolveFilePath, false);
                                if (uiSettings != null)
                                    settingsDoc = uiSettings.Document;
                            }

                            // A unit whose file cannot be opened is skipped. Nothing is added to
                            // unitModels, so the assembly gets fewer units than were selected.
                            if (settingsDoc == null)
                            {
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Failed to open the solved model: " + SolveFilePath));
                                Logger.LogWarning(string.Format("Failed to open solved model '{0}'. Skipping unit.", SolveFilePath));
                                continue;
                            }

                            // The unit path is taken from the opened document, and FindWidth fills
                            // the measured dimensions on m before the document is closed.
                            m.UnitPath = settingsDoc.PathName;
                            MultiFamilyTools.FindWidth(settingsDoc, m);

                            try
                            {
                                // Closing after measuring keeps only the current document open
                                // before the next unit. A close failure is recorded and the unit
                                // is still added.
                                SolveTools.CloseCurrentDocument(app, currDoc, settingsDoc, false);
                            }
                            catch (Exception ex)
                            {
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while closing the solved model"));
                                Logger.LogDebug("Failed to close model. Exception: " + ex.Message);
                                Logger.LogWarning(ex);
                            }
                            unitModels.Add(m);
                        }
                        else
                        {
                            // CloudModel_isComplete is overwritten from each unit's result, so the
                            // value handed to assembly is the last unit's. AbortSolve returns at
                            // once and skips assembly and progress finalization. Skipped moves to
                            // the next unit without a progress update.
                            var result = await SolveMultiFamilyUnit(unit, solveContext, filesToAvoidBackupCleanUp, unitModels);
                            CloudModel_isComplete = result.SaveAsCloudModel;
                            if (result.AbortSolve)
                                return;
                            if (result.Skipped)
                                continue;
                        }

                        // Progress advances once for each unit that reaches the end of the loop
                        // body.
                        UpdateSolveProgress(SolveMultiFamilyProgress);
                    }

                    // 3. Assemble
                    if (GeneralInfo.IsAutoAssemble)
                    {
                        // The progress bar is reset for the assembly stage and counts up to the
                        // number of units.
                        SolveMultiFamilyProgress.Message = "Assembling units...";
                        SolveMultiFamilyProgress.CurrentValue = 0;
                        SolveMultiFamilyProgress.MaxValue = Units.Count;

                        // Copy assembly template
                        var assemblyTemplateFile = new FileInfo(GeneralInfo.AssemblyTemplate);
                        // The assembly template is copied into the same job folder as the units,
                        // overwriting an earlier copy. A copy failure is only logged, and opening
                        // then uses any file already there.
                        var resultPath = Path.Combine(GeneralInfo.JobLocation, GeneralInfo.JobName);
                        if (!Directory.Exists(resultPath))
                            Directory.CreateDirectory(resultPath);
                        try
                        {
                            assemblyTemplateFile.CopyTo(Path.Combine(resultPath, assemblyTemplateFile.Name), true);
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }


                        // Open template after copy
                        string assemblyTemplatePath = Path.Combine(resultPath, assemblyTemplateFile.Name);
                        // The copied template, not the original, is opened, so the template file
                        // itself is never modified.
                        UIDocument uiAssemblyDoc = SolveTools.SafelyOpenAndActivateSolveDocument(uiApp, assemblyTemplatePath);
                        if (uiAssemblyDoc == null || uiAssemblyDoc.Document == null)
                        {
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Failed to open the assembly template: " + assemblyTemplatePath));
                            Logger.LogWarning(string.Format("Failed to open assembly template '{0}'. Skipping assembly.", assemblyTemplatePath));
                        }
                        else
                        {
                            Document assemblyTemplateDoc = uiAssemblyDoc.Document;
                            // The units are assembled into the template document using the unit
                            // models gathered above and the last unit's cloud flag.
                            AssembleStripDrawing(assemblyTemplateDoc, assemblyTemplatePath, resultPath, unitModels, solveContext, CloudModel_isComplete);
                        }
                    }

                    // These final progress updates run whether or not auto-assembly was on or
                    // succeeded.
                    SolveMultiFamilyProgress.Message = "Finished assembling units.";
                    SolveMultiFamilyProgress.IsSolving = false;
                    SolveMultiFamilyProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveMultiFamilyProgress.StartTime);

                    SolveMultiFamilyProgress.WakeUp();
                }
                #endregion Solve Multi Family

                #region Edit Multi Family
                else if (request == SolveRequest.EditMultiFamily)
                {
                    // The strip drawing being edited is the current document. Its path may change
                    // later when it is relocated.
                    Document stripDrawingDoc = currDoc;
                    string stripDrawingPath = currDoc.PathName;

                    // With no original solve data, DetectChanges is expected to flag every unit.
                    // The warning records that this happened.
                    if (OriginalSolveData == null)
                        Logger.LogWarning($"{nameof(SolveHandler)}: An edit re-solve arrived with no original solve data, so every unit will be re-solved.");

                    // The change list is read by index alongside Units below, so it must have an
                    // entry for each unit in the same order.
                    var changes = MultiFamilyTools.DetectChanges(OriginalSolveData, Units.ToList(), GeneralInfo);

                    SolveMultiFamilyProgress.Message = "Analyzing changes...";
                    SolveMultiFamilyProgress.MaxValue = Units.Count;
                    SolveMultiFamilyProgress.CurrentValue = 0;
                    SolveMultiFamilyProgress.StartTime = DateAndTime.Now;

                    var unitModels = new List<MultiFamilyUnit>();
                    bool abandoned = false;
                    bool linksUnloaded = false;

                    // Each unit is either re-solved or measured from its existing solved model.
                    // Any failure abandons the whole edit, so the strip drawing is only rebuilt
                    // when every unit is ready.
                    for (int i = 0; i < Units.Count; i++)
                    {
                        var unit = Units[i];
                        // The export flags follow the current unit, as in the solve branch.
                        var change = changes[i];
                        ExportXray = unit.IsConnect;
                        ExportFBX = unit.IsFBX;
                        ExportIFC = unit.IsIFC;

                        // The solved model recorded for this unit at the last solve
                        var solvedModelPath = "";
                        // The recorded solved path is matched by position. Units beyond the
                        // recorded count, or runs with no original data, get an empty path.
                        if (OriginalSolveData != null && OriginalSolveData.Units != null && i < OriginalSolveData.Units.Count)
                            solvedModelPath = OriginalSolveData.Units[i].SolvedUnitPath;

                        // A unit that reported no changes but whose solved model cannot be found has nothing to
                        // measure by — re-solve it instead
                        if (!change.NeedsResolve && (string.IsNullOrWhiteSpace(solvedModelPath) || !File.Exists(solvedModelPath)))
                        {
                            // For example, a unit flagged unchanged whose recorded path is empty
                            // or no longer exists on disk is switched to a re-solve.
                            Logger.LogWarning($"{nameof(SolveHandler)}: '{unit.UnitTitle}' reported no changes but its solved model is missing, re-solving it. Path: {solvedModelPath}");
                            change.NeedsResolve = true;
                        }

                        // Links are unloaded before the first re-solve only, so a run where no
                        // unit needs re-solving leaves the drawing's links loaded.
                        if (change.NeedsResolve)
                        {
                            SolveMultiFamilyProgress.Message = $"Re-solving {unit.UnitTitle}...";

                            // Unload the strip drawing's links once, before the first unit is re-solved
                            if (!linksUnloaded)
                            {
                                UnloadStripLinks(stripDrawingDoc);
                                linksUnloaded = true;
                            }

                            // One unit that is skipped or aborted abandons the edit, because a
                            // partial set of units would assemble an inconsistent drawing.
                            var resolveResult = await SolveMultiFamilyUnit(unit, solveContext, filesToAvoidBackupCleanUp, unitModels);
                            CloudModel_isComplete = resolveResult.SaveAsCloudModel;
                            if (resolveResult.Skipped || resolveResult.AbortSolve)
                            {
                                Logger.LogWarning($"{nameof(SolveHandler)}: Could not re-solve '{unit.UnitTitle}', abandoning the edit. The drawing was not saved.");
                                abandoned = true;
                                break;
                            }
                        }
                        else
                        {
                            SolveMultiFamilyProgress.Message = $"Measuring {unit.UnitTitle}...";

                            // Use the solved model if it is already open, otherwise open it
                            var openDoc = FindOpenDocument(app, solvedModelPath);
                            // openedHere tracks whether this code opened the document, so a solved
                            // model the user already had open is not closed afterwards.
                            bool openedHere = false;
                            if (openDoc == null)
                            {
                                var uiSolved = SolveTools.SafelyOpenAndActivateSolveDocument(app, solvedModelPath);
                                if (uiSolved == null || uiSolved.Document == null)
                                {
                                    Logger.LogWarning($"{nameof(SolveHandler)}: Failed to open the solved model for '{unit.UnitTitle}', abandoning the edit. The drawing was not saved. Path: {solvedModelPath}");
                                    abandoned = true;
                                    break;
                                }
                                openDoc = uiSolved.Document;
                                openedHere = true;
                            }

                            // Measure the unit's dimensions straight from the solved model
                            var m = new MultiFamilyUnit();
                            // Measured units are named by the title without the suffix and point
                            // at the recorded solved path rather than a new copy.
                            m.UnitName = unit.UnitTitle.Replace(UnitSettingsSuffix, "");
                            m.UnitPath = solvedModelPath;
                            // FindWidth reads the dimensions straight from the solved model, with
                            // no re-solve.
                            MultiFamilyTools.FindWidth(openDoc, m);
                            unitModels.Add(m);

                            // Only close what was opened for this read
                            if (openedHere)
                            {
                                // The close happens only for documents opened in this loop. A
                                // close failure is only logged.
                                try
                                {
                                    SolveTools.CloseCurrentDocument(app, currDoc, openDoc, false);
                                }
                                catch (Exception ex)
                                {
                                    Logger.LogDebug("Failed to close model. Exception: " + ex.Message);
                                    Logger.LogWarning(ex);
                                }
                            }
                        }

                        UpdateSolveProgress(SolveMultiFamilyProgress);
                    }

                    // This check catches units that were skipped without a break. For example, 3
                    // prepared models for 4 units abandons the edit.
                    if (!abandoned && unitModels.Count != Units.Count)
                    {
                        Logger.LogWarning($"{nameof(SolveHandler)}: Prepared {unitModels.Count} of {Units.Count} units, abandoning the edit. The drawing was not saved.");
                        abandoned = true;
                    }

                    // Re-assemble the edited drawing in place
                    if (!abandoned)
                    {
                        // The drawing is assembled only when every unit is ready, with a fresh log
                        // and the progress reset to count units again.
                        SolveMultiFamilyProgress.Message = "Updating strip drawing...";
                        SolveMultiFamilyProgress.CurrentValue = 0;
                        SolveMultiFamilyProgress.MaxValue = Units.Count;
                        ExtApp.thisApp.sl = new SolveLog(request);

                        // RelocateStripDrawing returns the path the drawing should be assembled
                        // at, and its folder becomes the assembly's output folder.
                        stripDrawingPath = RelocateStripDrawing(stripDrawingDoc, stripDrawingPath);
                        var stripDrawingFolder = new FileInfo(stripDrawingPath).Directory.FullName;

                        // The edit assembles into the already open strip drawing instead of a
                        // copied template.
                        AssembleStripDrawing(stripDrawingDoc, stripDrawingPath, stripDrawingFolder, unitModels, solveContext, CloudModel_isComplete);
                    }

                    // The final message tells the user whether the drawing was updated or should
                    // be closed without saving.
                    SolveMultiFamilyProgress.Message = abandoned ? "Could not update the strip drawing. Nothing was saved - close it without saving." : "Finished updating the strip drawing.";
                    SolveMultiFamilyProgress.IsSolving = false;
                    SolveMultiFamilyProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveMultiFamilyProgress.StartTime);

                    SolveMultiFamilyProgress.WakeUp();
                }
                #endregion Edit Multi Family

                #region Solve Multiple Projects
                else if (request == SolveRequest.SolveMultipleProjects)
                {
                    // Before we update/upload Revit files, make sure any open that we need to use already has the EDM cache file path
                    foreach (RevitProjectFile file in SelProjectFiles)
                    {
                        // Cloud project files get their local cache path set before any copying,
                        // so their local files are in place for the steps that follow.
                        if (file.IsCloudModel)
                            ProjectTools.SetCloudModelLocalCacheFilepath(uiApp, file, currDoc);
                    }

                    // Solved copies and their link targets live in the solved-category folder,
                    // which is created if missing.
                    DirectoryInfo projFolder = new DirectoryInfo(projDir.FullName + "\\" + GarbeRenDefaults.SolvedCategory);
                    projFolder.Create();

                    // On a cloud run with a token the copies are made in a temporary folder
                    // instead. Link targets and export paths still use projFolder.
                    DirectoryInfo actualSolvedProjFolder = projFolder;
                    if (currDoc.IsModelInCloud && CloudModel_isComplete)
                    {
                        string guidFilename = SolveTools.GetSolvedPathInTemporaryFolderForCloudProcessing(CloudModel_isComplete, GarbeRenDefaults.SolvedCategory);
                        if (!string.IsNullOrEmpty(guidFilename))
                            actualSolvedProjFolder = new DirectoryInfo(guidFilename);
                    }

                    // Every project file in the spec is listed, not just the selected ones, so
                    // links to any of them are unloaded, repointed and reloaded.
                    List<RevitProjectFile> projFileReferences = GarbeRenXml.GetRevitProjectFiles(lspecFile);

                    // For the main file that we will do projects for, populate the file paths
                    foreach (var file in projFileReferences)
                    {
                        // SolvedFileName falls back to FileName. The solved path is projFolder
                        // with the name, the solved suffix and ".rvt". The same is done for the
                        // spec list and the selection.
                        if (string.IsNullOrEmpty(file.SolvedFileName)) file.SolvedFileName = file.FileName;
                        file.SolvedFilePath = projFolder.FullName + "\\" + file.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt";
                    }

                    foreach (var file in SelProjectFiles)
                    {
                        if (string.IsNullOrEmpty(file.SolvedFileName)) file.SolvedFileName = file.FileName;
                        file.SolvedFilePath = projFolder.FullName + "\\" + file.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt";
                    }

                    // Unload all currently open linked models of Revit Project Files so that the link is not locked.
                    foreach (Document projDoc in app.Application.Documents)
                    {
                        // Linked documents are skipped, and only their hosts' link types are
                        // examined.
                        if (!projDoc.IsValidObject || projDoc.IsLinked) continue;
                        FilteredElementCollector links = new FilteredElementCollector(projDoc);
                        links.OfClass(typeof(RevitLinkType));
                        foreach (RevitLinkType link in links)
                        {
                            if (link.IsExternalFileReference() && !link.IsNestedLink)
                            {
                                ExternalFileReference linkFileRef = link.GetExternalFileReference();
                                var extModelPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(linkFileRef.GetAbsolutePath());
                                // The match is a substring test on the link's path, so a project
                                // file named "Core" also matches a link to "Core2". Matching links
                                // are unloaded so their files are free for copying and reloading.
                                var lfrs = projFileReferences.Where(f => extModelPath.Contains(f.FileName));
                                if (lfrs.Count() > 0)
                                    link.Unload(null);
                            }
                        }
                    }


                    // Each selected file runs the same steps: copy, open, prepare, relink, solve,
                    // export, close, queue for upload, clean up backups, write its log and advance
                    // the progress.
                    foreach (RevitProjectFile projFile in SelProjectFiles)
                    {
                        // save_isComplete marks a cloud project file on a run with no token. Its
                        // upload item is serialized to file rather than left queued.
                        bool save_isComplete = projFile.IsCloudModel && !CloudModel_isComplete;

                        ExtApp.thisApp.sl = new SolveLog(request);
                        // solveFile sits in projFolder and receives local exports. cloudFilepath
                        // is the copy that is actually opened and solved. The two coincide on
                        // local runs.
                        var solveFile = new FileInfo(projFolder.FullName + "\\" + projFile.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt");
                        var cloudFilepath = new FileInfo(actualSolvedProjFolder.FullName + "\\" + projFile.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt");

                        // A project file with no source path cannot be copied. It is logged as
                        // failed and counted in the progress, and the next file is processed.
                        if (string.IsNullOrEmpty(projFile.SourceFilePath))
                        {
                            ExtApp.thisApp.sl.Failed = true;
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("Unable to locate local Revit project file. Please try saving the project manually before solving. If this doesn't work, try re-adding it as a Project File.", "Local Revit project file not found."));
                            SolveTools.WriteSolveLog(projDir, null, projFile, solveFile, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, false);
                            UpdateSolveProgress(SolveMultipleProjectsProgress);
                            continue;
                        }
                        else
                        // Copy the file to the solve directory
                        {
                            try
                            {
                                var projFileCopy = new FileInfo(projFile.SourceFilePath);
                                // The source is copied over any previous solved copy, and the
                                // read-only attribute is cleared so the copy can be saved. A
                                // failed copy is handed to HandleExceptionWhenCreatingSolvedFile,
                                // logged, and the file is skipped.
                                projFileCopy.CopyTo(cloudFilepath.FullName, true);
                                FileTools.ClearReadOnlyAttribute(cloudFilepath.FullName);
                            }
                            catch (Exception ex)
                            {
                                // handle file in use exception (e.g. ipad upload)
                                HandleExceptionWhenCreatingSolvedFile(ex, "SolveMultipleProjects");

                                SolveTools.WriteSolveLog(projDir, null, projFile, cloudFilepath, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, false);
                                UpdateSolveProgress(SolveMultipleProjectsProgress);

                                continue;
                            }
                        }

                        // The progress window shows the copy's file name while it is solved.
                        SolveMultipleProjectsProgress.Message = cloudFilepath.Name;
                        SolveMultipleProjectsProgress.WakeUp();

                        Document solvedDoc = null;
                        try
                        {
                            // open solved file as an active document
                            List<SolveItems> solveItems = new List<SolveItems>();

                            try
                            {
                                // An open failure shows a message and records disk space when the
                                // exception calls for it. The file's log is then written, the
                                // progress advanced and the file skipped.
                                solvedDoc = SolveTools.OpenAndDetachIfWorkshared(app, cloudFilepath.FullName, currDoc.IsModelInCloud);
                            }
                            catch (Exception ex)
                            {
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while opening the model: " + ex.Message));
                                MessageBox.Show("An error occurred while opening the model: " + ex.Message + "\r\n\r\n", "GarbeRen - Solve Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                                SolveTools.RecordDiskSpaceIfNeeded(ex, projDir.FullName);
                                SolveTools.WriteSolveLog(projDir, null, projFile, cloudFilepath, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, false);
                                UpdateSolveProgress(SolveMultipleProjectsProgress);
                                ExtApp.thisApp.sl = null;
                                continue;
                            }

                            // 1. Prepare the model
                            try
                            {
                                // The opened copy is prepared. On failure it is logged and
                                // skipped, and the copy is not closed.
                                ProcessProjectFile(null, solvedDoc, app, ref solveItems);
                            }
                            catch (Exception ex)
                            {
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while preparing the model"));
                                Logger.LogDebug("Failed to prepare model. Exception: " + ex.Message);
                                Logger.LogWarning(ex);
                                MessageBox.Show("An error occurred while preparing the model: " + ex.Message + "\r\n\r\n", "GarbeRen - Solve Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                                // 1b. Write log
                                SolveTools.WriteSolveLog(projDir, null, projFile, cloudFilepath, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, false);
                                ExtApp.thisApp.sl = null;
                                continue;
                            }

                            // A copy that yields no solve properties is closed, logged and
                            // skipped.
                            var solveProps = solveItems.FirstOrDefault();
                            if (solveProps == null)
                            {
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "No document information available"));
                                // Missing document information skips this project file: its copy
                                // is closed, the log written, and the next file is solved.
                                SolveTools.CloseCurrentDocument(app, currDoc, solvedDoc, false);
                                SolveTools.WriteSolveLog(projDir, null, projFile, cloudFilepath, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, false);
                                UpdateSolveProgress(SolveMultipleProjectsProgress);
                                ExtApp.thisApp.sl = null;
                                continue;
                            }

                            // The copy's backup folder name, its title plus "_backup", is kept out
                            // of this file's backup cleanup.
                            if (!solvedDoc.IsWorkshared)
                                filesToAvoidBackupCleanUp.Add(solvedDoc.Title + "_backup");

                            // Update links using projFileReferences

                            FilteredElementCollector links2 = new FilteredElementCollector(solvedDoc);
                            // Only relative top-level links whose name, minus the solved suffix,
                            // exactly equals a spec project file's FileName are repointed into
                            // projFolder. For example, link "Core" plus suffix plus ".rvt" gives
                            // "Core", which matches FileName "Core".
                            links2.OfClass(typeof(RevitLinkType));
                            foreach (RevitLinkType link in links2)
                            {
                                if (!link.IsExternalFileReference() || link.IsNestedLink) continue;

                                ExternalFileReference linkFileRef = link.GetExternalFileReference();
                                if (linkFileRef.PathType == PathType.Relative)
                                {
                                    string extModelPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(linkFileRef.GetAbsolutePath());
                                    string extModelName = Path.GetFileNameWithoutExtension(extModelPath);
                                    if (extModelName.EndsWith(GarbeRenDefaults.SolvedExtension))
                                        extModelName = extModelName.Substring(0, extModelName.LastIndexOf(GarbeRenDefaults.SolvedExtension));

                                    var lfrs = projFileReferences.Where(f => f.FileName == extModelName);
                                    if (lfrs.Count() > 0)
                                    {
                                        string projectFilePath = "";
                                        if (extModelPath.Contains(GarbeRenDefaults.SolvedExtension + ".rvt"))
                                        {
                                            projectFilePath = projFolder.FullName + "\\" + link.Name;
                                        }
                                        else
                                        {
                                            projectFilePath = projFolder.FullName + "\\" + link.Name.Replace(".rvt", GarbeRenDefaults.SolvedExtension + ".rvt");
                                        }
                                        try
                                        {
                                            link.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(projectFilePath), null);
                                        }
                                        catch (Exception ex)
                                        {
                                            Logger.LogWarning(ex);
                                        }
                                    }
                                }
                            }

                            // With no primary solve view the log is marked failed and the solve
                            // and exports are skipped. The copy is still closed, queued and logged
                            // below.
                            var primViewId = SettingTools.GetElemIdProjectSetting(solvedDoc, SchemaProvider.PrimarySolveViewSchema());
                            if (primViewId == null || primViewId == ElementId.InvalidElementId)
                            {
                                Logger.LogWarning(string.Format("Primary Solve View not found for '{0}'.", solvedDoc.PathName));
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Primary Solve View not found."));
                            }
                            else
                            {
                                // A project file flagged DontMirror is solved without mirroring
                                // even when Mirror is set for the run.
                                bool solveMirror = Mirror;
                                if (projFile.DontMirror) solveMirror = false;

                                // Activate each non-template solve view plan, then the primary solve view
                                List<Element> viewPlanElems = new FilteredElementCollector(solvedDoc).OfClass(typeof(ViewPlan)).ToElements().ToList();
                                // This collects the plan views that are not templates and carry a
                                // valid SolveViewSchema entity. The chained Selects only wrap and
                                // unwrap each view with its data object.
                                List<Element> solveViewPlans = viewPlanElems
                                    .Select(vp => (ViewPlan)vp)
                                    .Select(vp => new { vp, vpDao = ElementDaoFactory.Create(vp) })
                                    .Select(a => new { a, entDao = a.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)a.vpDao)) })
                                    .Where(a => !a.a.vp.IsTemplate && a.entDao.IsValid())
                                    .Select(a => new { a, viewP = a.a.vpDao })
                                    .Select(a => a.viewP.GetElement())
                                    .ToList();

                                // Each solve view plan is activated in turn, then the primary
                                // solve view is made active, so the solve starts with the primary
                                // view active.
                                foreach (ViewPlan viewPlan in solveViewPlans)
                                {
                                    uiApp.ActiveUIDocument.ActiveView = viewPlan;
                                }
                                uiApp.ActiveUIDocument.ActiveView = (View)solvedDoc.GetElement(primViewId);

                                ExtApp.thisApp.RollBackFailures = false;
                                ExtApp.thisApp.IgnoreWarningsWithoutResolutions = projSet.IgnoreWarningsWithoutResolutions;
                                // The project is solved with the per-file mirror choice. Warning
                                // handling follows the project setting until it is reset after the
                                // routines.
                                SolveTools.SolveProject(solvedDoc, lspecFile, OptSels, solveMirror, ExecRoutines, null, null, null, false, false, null, app, solveProps);

                                // The mirror process is awaited and the post-solve routines follow
                                // it, as in the active-project branch.
                                if (solveMirror)
                                    await SolveTools.Exec_MirrorProcess(solvedDoc, uiApp, lspecFile);

                                if (ExecRoutines)
                                    SolveTools.Exec_SolveRoutinePhase_PostSolve_PostMirror(lspecFile, solvedDoc, OptSels);

                                ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;

                                // Export X-Ray if selected
                                if (ExportXray && SettingTools.IsXrayInstalled())
                                {
                                    // The Xray XML is written next to solveFile, in projFolder,
                                    // even when the copy itself sits in the temporary cloud
                                    // folder.
                                    try
                                    {
                                        Document doc = solvedDoc;
                                        SolveTools.XrayCollect(doc, solveFile.DirectoryName + "\\" + Path.GetFileNameWithoutExtension(doc.PathName) + ".xml", null, projSet);
                                    }
                                    catch (Exception ex)
                                    {
                                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error exporting Pipeline Connect : " + ex.Message));
                                        Logger.LogWarning(ex);
                                    }
                                }

                                // Export CAD viewsheets
                                bool shouldGatherUploadPropertiesNextSolve = (projFile.IsCloudModel && CloudModel_isComplete);
                                // FBX and IFC are exported only when this file is not a cloud
                                // model on a run with a token. The upload item carries the flags
                                // instead.
                                if (!shouldGatherUploadPropertiesNextSolve)
                                {
                                    if (ExportFBX)
                                        SolveTools.ExportFBXViews(solvedDoc, solveFile);

                                    if (ExportIFC)
                                        SolveTools.ExportIFCViews(solvedDoc, solveFile);
                                }
                            }

                            // close solved document
                            try
                            {
                                // Closing happens inside the try. A failure earlier in this file
                                // is recorded by the catch below, which also closes the document.
                                SolveTools.CloseCurrentDocument(app, currDoc, solvedDoc, true);
                            }
                            catch (Exception ex)
                            {
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while closing the solved model"));
                                Logger.LogDebug("Failed to close model. Exception: " + ex.Message);
                                Logger.LogWarning(ex);
                            }
                        }
                        catch (Exception ex)
                        {
                            // This catch records any failure from opening through exporting. It
                            // closes the copy if one was opened, so the next file starts with only
                            // the current document open.
                            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("executing the Solve");

                            ExtApp.thisApp.sl.Failed = true;
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error saving solved project: " + ex.Message));
                            if (Logger.IsRevitApiContextException(ex))
                                Logger.LogWarning(ex);
                            else
                                Logger.LogError("SolveMultipleProjects", ex);

                            // Closing is attempted only when the copy was opened. A close failure
                            // here is only logged.
                            if (solvedDoc != null)
                            {
                                try
                                {
                                    SolveTools.CloseCurrentDocument(app, currDoc, solvedDoc, false);
                                }
                                catch (Exception closeEx)
                                {
                                    Logger.LogWarning(closeEx);
                                }
                            }
                        }

                        // If CloudModel and uploadsettings
                        if (save_isComplete || CloudModel_isComplete)
                        {
                            // The mirror flag stored with the upload item honours the file's
                            // DontMirror. The enqueue-then-dequeue pattern matches the
                            // active-project branch.
                            bool mirror_isComplete2 = Mirror;
                            if (projFile.DontMirror) mirror_isComplete2 = false;

                            // Upload the solved project to Autodesk Docs, and if the original was cloud, link it
                            SolveRevitItem solveItem = new SolveRevitItem(request, lspecFile, solveFile, cloudFilepath, mirror_isComplete2, ExportFBX, ExportIFC);
                            APSTools.CloudModelUploadList.Enqueue(solveItem);
                            // For a cloud file without a token, the front queue entry is dequeued
                            // and serialized to file. With an empty queue that entry is the one
                            // just added.
                            if (save_isComplete)
                            {
                                SolveRevitItem solveRvtItem = APSTools.CloudModelUploadList.Dequeue();
                                solveRvtItem.SerializeObjectToFile();
                            }

                            if (CloudModel_isComplete && useVersionLimit)
                            {
                                string id = SolveTools.GetCleanupFolderId(lspecFile, cloudFilepath);
                                if (!folderPathsToCleanup.Contains(id))
                                    folderPathsToCleanup.Add(id);
                            }
                        }

                        // Backup cleanup runs after each file over the whole solved folder,
                        // sparing the names collected so far in this run.
                        DirectoryInfo[] projectDBDirs = projFolder.GetDirectories();
                        SolveTools.DeleteUnusedBackupFolders(filesToAvoidBackupCleanUp, projectDBDirs, ExtApp.thisApp.sl);

                        // Write Log
                        SolveTools.WriteSolveLog(projDir, null, projFile, cloudFilepath, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, false);
                        UpdateSolveProgress(SolveMultipleProjectsProgress);
                    }

                    // Reload the unloaded links of the project files
                    foreach (Document projDoc in app.Application.Documents)
                    {
                        // After all files are done, links in open host documents that are still
                        // unloaded and whose path contains a spec project file name are reloaded.
                        // Each reload failure is logged and the rest continue.
                        if (!projDoc.IsValidObject || projDoc.IsLinked) continue;
                        FilteredElementCollector links = new FilteredElementCollector(projDoc);
                        links.OfClass(typeof(RevitLinkType));
                        foreach (RevitLinkType link in links)
                        {
                            if (link.IsExternalFileReference() && !link.IsNestedLink)
                            {
                                ExternalFileReference linkFileRef = link.GetExternalFileReference();
                                if (linkFileRef.GetLinkedFileStatus() == LinkedFileStatus.Unloaded)
                                {
                                    var extModelPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(linkFileRef.GetAbsolutePath());
                                    var lfrs = projFileReferences.Where(f => extModelPath.Contains(f.FileName));
                                    if (lfrs.Count() > 0)
                                    {
                                        try
                                        {
                                            link.Reload();
                                        }
                                        catch (Exception ex)
                                        {
                                            Logger.LogWarning(ex);
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // Clean-up any files like marked with (Tmp-nnn)
                    FileInfo[] files = projFolder.GetFiles("*" + GarbeRenDefaults.SolvedExtension + ".*.rvt");
                    // Temporary numbered copies in projFolder, those with an extra dotted segment
                    // after the solved suffix, are deleted. A file that cannot be deleted is
                    // logged and left.
                    foreach (FileInfo file in files)
                    {
                        try
                        {
                            file.Delete();
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }

                    // Cloud runs with a token finish with the same three steps as the
                    // active-project branch, with true passed as the fifth ExportSolvedCloudModel
                    // argument here instead of false.
                    if (CloudModel_isComplete)
                    {
                        SolveMultipleProjectsProgress.Message = "Uploading";
                        SolveTools.ExportSolvedCloudModel(lspecFile, app, currDoc, null, true, null);
                        bool wantXray = ExportXray && SettingTools.IsXrayInstalled();
                        SolveTools.UploadNonRevitFiles(app, lspecFile, projDir, true, null, wantXray);
                        SolveTools.PerformVersionLimitCleanup(lspecFile, folderPathsToCleanup);
                    }

                    // Clearing IsSolving and the message, then waking the progress window, lets it
                    // show that the run is done.
                    SolveMultipleProjectsProgress.IsSolving = false;
                    SolveMultipleProjectsProgress.Message = "";
                    SolveMultipleProjectsProgress.WakeUp();
                }
                #endregion Solve Multiple Projects

                #region Solve OptionSets
                else if (request == SolveRequest.SolveOptionSets)
                {
                    // One keep-list is collected for each project file in each option set. At the
                    // end, backup cleanup runs once per list over all option-set folders gathered
                    // in the run.
                    List<List<string>> filesToAvoidBackupCleanUp_forEachOptionSet = new List<List<string>>();

                    // allSettingsFolderContents gathers the subfolders of every option-set folder
                    // visited. temporaryFilesToDeleteAtTheEnd holds the (Tmp) copies, deleted only
                    // after the loops finish.
                    List<DirectoryInfo> allSettingsFolderContents = new List<DirectoryInfo>();
                    List<FileInfo> temporaryFilesToDeleteAtTheEnd = new List<FileInfo>();
                    List<SolveItems> solveItems = new List<SolveItems>();

                    // Before we heavily mass-update Revit files, make sure any open that we need to use already has the EDM cache file path
                    foreach (RevitProjectFile file in SelProjectFiles)
                    {
                        if (file.IsCloudModel)
                            ProjectTools.SetCloudModelLocalCacheFilepath(uiApp, file, currDoc);
                    }

                    // A blank OutputCategory falls back to the default option-sets folder name
                    // under projDir.
                    string dirName = string.IsNullOrWhiteSpace(OutputCategory) ? GarbeRenDefaults.OptionSetsCategory : OutputCategory;

                    DirectoryInfo projFolder = new DirectoryInfo(projDir.FullName + "\\" + dirName);
                    DirectoryInfo localSolveProjFolder = projFolder;

                    // Get cloud version folder with GUID name relative to snapshots folder
                    if (currDoc.IsModelInCloud && CloudModel_isComplete)
                    {
                        // On a cloud run with a token the solved copies go to a temporary folder.
                        // Link targets and local exports still use projFolder.
                        string guidFilepath = SolveTools.GetSolvedPathInTemporaryFolderForCloudProcessing(CloudModel_isComplete, dirName);
                        if (!string.IsNullOrEmpty(guidFilepath))
                            localSolveProjFolder = new DirectoryInfo(guidFilepath);
                    }

                    // Folder for the X-Ray exports
                    DirectoryInfo xrayFolder = new DirectoryInfo(projDir.FullName + "\\" + GarbeRenDefaults.OptionSetsXrayCategory);

                    // All spec project files are used for link unloading, relinking and reloading,
                    // while only SelProjectFiles are solved.
                    List<RevitProjectFile> projFileReferences = GarbeRenXml.GetRevitProjectFiles(lspecFile);

                    // For the main file that we will do projects for, populate the SolvedFileName
                    foreach (var file in SelProjectFiles)
                    {
                        // Only SolvedFileName is defaulted here. Solved paths in this branch are
                        // built from it with the option-set code.
                        if (string.IsNullOrEmpty(file.SolvedFileName)) file.SolvedFileName = file.FileName;
                    }

                    // Unload all currently open linked models of Revit Project Files so that the link is not locked.
                    foreach (Document projDoc in app.Application.Documents)
                    {
                        // As in the multiple-projects branch, links in open host documents whose
                        // path contains a spec project file name are unloaded so the files can be
                        // copied.
                        if (!projDoc.IsValidObject || projDoc.IsLinked) continue;

                        var links = new FilteredElementCollector(projDoc);
                        links.OfClass(typeof(RevitLinkType));
                        foreach (RevitLinkType link in links)
                        {
                            if (link.IsExternalFileReference() && !link.IsNestedLink)
                            {
                                ExternalFileReference linkFileRef = link.GetExternalFileReference();
                                var extModelPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(linkFileRef.GetAbsolutePath());
                                var lfrs = projFileReferences.Where(f => extModelPath.Contains(f.FileName));
                                if (lfrs.Count() > 0)
                                    link.Unload(null);
                            }
                        }
                    }

                    // These options are built once and reused for every workshared SaveAs below:
                    // save as central, overwriting existing files.
                    SaveAsOptions saveASopts = new SaveAsOptions();
                    WorksharingSaveAsOptions worksharingOptions = new WorksharingSaveAsOptions();
                    worksharingOptions.SaveAsCentral = true;
                    saveASopts.SetWorksharingOptions(worksharingOptions);
                    saveASopts.OverwriteExistingFile = true;

                    // For each of the selected configurations, solve then run routines and save
                    foreach (OptSet oSet in OptSets)
                    {
                        // Each option set starts a new keep-list. The list is added to the per-set
                        // collection once for each file that is saved.
                        filesToAvoidBackupCleanUp = new List<string>();

                        // OptSels is rebuilt for every set: the spec's default option-set
                        // selections first, then the set's own selections.
                        OptSels = GarbeRenXml.GetDefaultOptSetOptSels(lspecFile, true);
                        foreach (var optSel in oSet.OptSels.ToList())
                        {
                            OptSels.Add(optSel);

                            // Add a group code only selection to it if there isn't one already
                            if (!string.IsNullOrEmpty(optSel.OptGroup.Code) && (from o in OptSels where o.CodeOnly == true && o.Code == optSel.OptGroup.Code select o).ToList().Count < 1)
                            {
                                // A selection for the group's code is added when OptSels has no
                                // code-only entry with that code. For example, a selection in
                                // group "K" adds one entry for "K" the first time, and none after
                                // that.
                                OptSels.Add(new OptSel(optSel.OptGroup.Code, optSel.OptGroup.Name, false));
                            }
                        }

                        // ALWAYS is added for every set, and MIRROR when the run is mirrored.
                        OptSels.Add(new OptSel("ALWAYS", "", false)); //Always Show - old functionality
                        if (Mirror)
                            OptSels.Add(new OptSel("MIRROR", "", false)); //used to be Mirror Check

                        // The folder for the set is projFolder\M-code when mirrored and
                        // projFolder\code otherwise. For example, set "OS1" mirrored gives
                        // projFolder\M-OS1.
                        string delimiter = "";
                        if (Mirror)
                            delimiter = "\\M-";
                        else
                        {
                            delimiter = "\\";
                        }

                        // projFolder2 receives exports and link targets for the set.
                        // localCloudVersionProjFolder receives the saved copy, and both are
                        // created if missing.
                        DirectoryInfo projFolder2 = new DirectoryInfo(projFolder.FullName + delimiter + oSet.Code);
                        DirectoryInfo localCloudVersionProjFolder = new DirectoryInfo(localSolveProjFolder.FullName + delimiter + oSet.Code);

                        if (!projFolder2.Exists) projFolder2.Create();

                        // Make cloud version directory
                        if (!localCloudVersionProjFolder.Exists)
                            localCloudVersionProjFolder.Create();

                        // solveProps and firstProcessedProject are reset for every set, so a
                        // single-file run processes its definition again for each set.
                        SolveItems solveProps = null;
                        ProcessProjectFileResult firstProcessedProject = null;

                        foreach (RevitProjectFile projFile in SelProjectFiles)
                        {
                            // Every file starts with a new log. A second one is created after the
                            // rule check, so a skipped file's log is simply replaced.
                            ExtApp.thisApp.sl = new SolveLog(request);

                            // With a single selected file, its source project is processed once
                            // per set through TryProcessProjectFile, before any copy is opened. A
                            // null result logs that file and skips it. A missing match on
                            // DocumentName ends the whole request.
                            if (SelProjectFiles.Count == 1 && solveProps == null)
                            {
                                // Just clear out any errors and add any options found to the initial list
                                firstProcessedProject = TryProcessProjectFile(projFile, currDoc, app, ref solveItems);

                                if (firstProcessedProject == null)
                                {
                                    SolveTools.WriteSolveLog(projDir, oSet, projFile, new FileInfo(localCloudVersionProjFolder.FullName + "\\" + projFile.SolvedFileName + delimiter + oSet.Code + ".rvt"), OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, ExportPDF);
                                    ExtApp.thisApp.sl = null;
                                    continue;
                                }

                                // The properties are matched by document name against the project
                                // file's FileName.
                                solveProps = solveItems.Where(fi => fi.DocumentName == projFile.FileName).FirstOrDefault();
                                if (solveProps == null)
                                {
                                    ExtApp.thisApp.sl.Failed = true;
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "No document information available"));
                                    return;
                                }
                            }

                            // save_isComplete is a cloud file with no token, serialized for later
                            // upload. The lowercase cloudModel_isComplete is a cloud file on a
                            // token run, which skips local DWG, PDF, FBX and IFC exports. Both
                            // differ from the run-wide CloudModel_isComplete.
                            bool save_isComplete = projFile.IsCloudModel && !CloudModel_isComplete;
                            bool cloudModel_isComplete = projFile.IsCloudModel && CloudModel_isComplete;
                            // A project file with a rule is solved only for sets whose selections
                            // satisfy that rule.
                            if (!string.IsNullOrEmpty(projFile.Rule) && !OptionRule.SolveRule(OptSels, projFile.Rule))
                                continue;

                            ExtApp.thisApp.sl = new SolveLog(request);
                            // A cancel requested from the progress window ends the request before
                            // this file is copied.
                            if (SolveOptionSetsProgress.AbortSolve) return;

                            // The file-name delimiter replaces the folder delimiter. For example,
                            // SolvedFileName "House" in set "OS1" becomes "House-M-OS1.rvt"
                            // mirrored or "House-OS1.rvt" otherwise.
                            if (Mirror)
                                delimiter = "-M-";
                            else
                                delimiter = "-";

                            // solveFile in projFolder2 is the export and XML target.
                            // localSolveCloudFile is the final saved model. Both names follow the
                            // pattern above.
                            var solveFile = new FileInfo(projFolder2.FullName + "\\" + projFile.SolvedFileName + delimiter + oSet.Code + ".rvt");
                            var localSolveCloudFile = new FileInfo(localCloudVersionProjFolder.FullName + "\\" + projFile.SolvedFileName + delimiter + oSet.Code + ".rvt");
                            // The source is copied to the (Tmp) path and solved there. With
                            // purging on it is saved to (Tmp-Purged). One of the two is copied to
                            // the final path after closing. For example, "House-OS1.rvt" gives
                            // "House-OS1(Tmp).rvt" and "House-OS1(Tmp-Purged).rvt".
                            var tmpOptSetOptPath = new FileInfo(localSolveCloudFile.FullName.Replace(".rvt", "(Tmp).rvt"));
                            var purgedPath = new FileInfo(localSolveCloudFile.FullName.Replace(".rvt", "(Tmp-Purged).rvt"));

                            // A file with no source path is logged as failed, counted in the
                            // progress, and skipped for this set.
                            if (string.IsNullOrEmpty(projFile.SourceFilePath))
                            {
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("Unable to locate local Revit project file. Please try saving the project manually before solving. If this doesn't work, try re-adding it as a Project File.", "Local Revit project file not found."));
                                SolveTools.WriteSolveLog(projDir, oSet, projFile, localSolveCloudFile, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, ExportPDF);
                                UpdateSolveProgress(SolveOptionSetsProgress);
                                continue;
                            }
                            else
                            // Copy the file
                            {
                                try
                                {
                                    // The copy overwrites an earlier (Tmp) file and clears
                                    // read-only. A copy failure is only logged, and the open below
                                    // then fails or opens what is already there.
                                    var projFileCopy = new FileInfo(projFile.SourceFilePath);
                                    projFileCopy.CopyTo(tmpOptSetOptPath.FullName, true);
                                    FileTools.ClearReadOnlyAttribute(tmpOptSetOptPath.FullName);
                                }
                                catch (Exception ex)
                                {
                                    // handle file in use exception (e.g. ipad upload)
                                    Logger.LogWarning(ex);
                                }
                            }

                            // The progress window shows the final file name for the set while this
                            // copy is solved.
                            SolveOptionSetsProgress.Message = localSolveCloudFile.Name;
                            SolveOptionSetsProgress.WakeUp();

                            Document projectDoc = null;
                            try
                            {
                                // The (Tmp) copy is opened, detached when workshared. On failure
                                // the file is logged as failed and skipped, with disk space
                                // recorded when the exception calls for it.
                                projectDoc = SolveTools.OpenAndDetachIfWorkshared(app, tmpOptSetOptPath.FullName, currDoc.IsModelInCloud);
                            }
                            catch (Exception ex)
                            {
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while opening the model: " + ex.Message));
                                MessageBox.Show("An error occurred while opening the model: " + ex.Message + "\r\n\r\n", "GarbeRen - Solve Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                                SolveTools.RecordDiskSpaceIfNeeded(ex, projDir.FullName); // just record in the sl, the message is already displayed
                                SolveTools.WriteSolveLog(projDir, oSet, projFile, new FileInfo(localCloudVersionProjFolder.FullName + "\\" + projFile.SolvedFileName + delimiter + oSet.Code + ".rvt"), OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, ExportPDF);
                                UpdateSolveProgress(SolveOptionSetsProgress);
                                ExtApp.thisApp.sl = null;
                                continue;
                            }

                            // Add opened files to avoid backup clean-up
                            if (!projectDoc.IsWorkshared)
                                filesToAvoidBackupCleanUp.Add(projectDoc.Title + "_backup");

                            // Additionally process the opened file;
                            // when the file was already processed, it is expected not to find anything to process
                            if (SelProjectFiles.Count > 1)
                            {
                                // With several selected files, each opened copy is processed
                                // itself. solveProps is then looked up by the copy's file name
                                // without extension and may be null.
                                var processed = TryProcessProjectFile(null, projectDoc, app, ref solveItems);
                                if (processed == null)
                                {
                                    SolveTools.WriteSolveLog(projDir, oSet, projFile, new FileInfo(localCloudVersionProjFolder.FullName + "\\" + projFile.SolvedFileName + delimiter + oSet.Code + ".rvt"), OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, ExportPDF);
                                    ExtApp.thisApp.sl = null;
                                    continue;
                                }

                                solveProps = solveItems.Where(fi => fi.DocumentName == Path.GetFileNameWithoutExtension(projectDoc.PathName)).FirstOrDefault();
                            }

                            // If the 'Purge after calcing' setting is on, we'll want to resave as tmp-purged and then later rename.
                            var purgeAfterSolveOn = SettingTools.GetBoolProjectSetting(projectDoc, SchemaProvider.PurgeAfterSolveSchema());

                            // Update links
                            FilteredElementCollector links = new FilteredElementCollector(projectDoc);
                            // Relative top-level links whose name, minus the solved suffix, starts
                            // with a spec project file name are repointed to that sibling's output
                            // for this set in projFolder2.
                            links.OfClass(typeof(RevitLinkType));
                            foreach (RevitLinkType link in links)
                            {
                                if (!link.IsExternalFileReference() || link.IsNestedLink) continue;

                                ExternalFileReference linkFileRef = link.GetExternalFileReference();
                                if (linkFileRef.PathType == PathType.Relative)
                                {
                                    string extModelPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(linkFileRef.GetAbsolutePath());
                                    string extModelName = Path.GetFileNameWithoutExtension(extModelPath);
                                    if (extModelName.EndsWith(GarbeRenDefaults.SolvedExtension))
                                        extModelName = extModelName.Substring(0, extModelName.LastIndexOf(GarbeRenDefaults.SolvedExtension));


                                    // This is a prefix match: FileName "Core" also matches a link
                                    // named "CoreB".
                                    var lfrs = projFileReferences.Where(f => extModelName.StartsWith(f.FileName));
                                    if (lfrs.Count() > 0)
                                    {

                                        string projectFilePath = "";
                                        // A link with the solved suffix has the suffix plus ".rvt"
                                        // replaced by the set ending. A plain link has ".rvt"
                                        // replaced. For example, "Core.rvt" in set "OS1"
                                        // unmirrored becomes projFolder2\Core-OS1.rvt. A sibling
                                        // not yet solved for this set fails LoadFrom, which is
                                        // only logged.
                                        if (extModelPath.Contains(GarbeRenDefaults.SolvedExtension + ".rvt"))
                                        {
                                            if (Mirror)
                                                projectFilePath = projFolder2.FullName + "\\" + link.Name.Replace(GarbeRenDefaults.SolvedExtension + ".rvt", "-M-" + oSet.Code + ".rvt");
                                            else
                                            {
                                                projectFilePath = projFolder2.FullName + "\\" + link.Name.Replace(GarbeRenDefaults.SolvedExtension + ".rvt", "-" + oSet.Code + ".rvt");
                                            }
                                        }
                                        else
                                        {
                                            if (Mirror)
                                                projectFilePath = projFolder2.FullName + "\\" + link.Name.Replace(".rvt", "-M-" + oSet.Code + ".rvt");
                                            else
                                            {
                                                projectFilePath = projFolder2.FullName + "\\" + link.Name.Replace(".rvt", "-" + oSet.Code + ".rvt");
                                            }
                                        }
                                        try
                                        {
                                            link.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(projectFilePath), null);
                                        }
                                        catch (Exception ex)
                                        {
                                            Logger.LogWarning(ex);
                                        }
                                    }
                                }
                            }

                            // Without a primary solve view the solve, exports, purge and saves are
                            // all skipped. The copy is still closed, its (Tmp) file copied to the
                            // final path, queued and logged.
                            var primViewId = SettingTools.GetElemIdProjectSetting(projectDoc, SchemaProvider.PrimarySolveViewSchema());
                            if (primViewId == null || primViewId == ElementId.InvalidElementId)
                            {
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Primary Solve View not found."));
                            }
                            else
                            {
                                // DontMirror on the project file overrides Mirror for this file's
                                // solve, mirror process and DWG export.
                                bool solveMirror = Mirror;
                                if (projFile.DontMirror) solveMirror = false;

                                // Only IgnoreWarnings is raised here, and it is reset after the
                                // DWG export. The set, project file and ExportViews are passed on
                                // to SolveProject.
                                ExtApp.thisApp.RollBackFailures = false;
                                ExtApp.thisApp.IgnoreWarnings = true;
                                SolveTools.SolveProject(projectDoc, lspecFile, OptSels, solveMirror, ExecRoutines, oSet, projFile, ExportViews, false, false, null, app, solveProps);

                                if (solveMirror)
                                    await SolveTools.Exec_MirrorProcess(projectDoc, uiApp, lspecFile);

                                if (ExecRoutines)
                                    SolveTools.Exec_SolveRoutinePhase_PostSolve_PostMirror(lspecFile, projectDoc, OptSels);

                                // DWG export is local only. It is skipped for cloud files on a
                                // token run.
                                if (!cloudModel_isComplete)
                                {
                                    SolveTools.ExportDWG(lspecFile, projectDoc, solveMirror, oSet, ExportViews, projFile, solveFile);
                                }

                                ExtApp.thisApp.IgnoreWarnings = false;

                                if (!cloudModel_isComplete && ExportPDF)
                                {
                                    // The QC PDF setting is read from the current document, not
                                    // from the solved copy. A missing setting only logs a message
                                    // and skips the PDF.
                                    var qcPdfExportSettingId = SettingTools.GetQcPdfExportSetting(currDoc);
                                    if (qcPdfExportSettingId == null)
                                    {
                                        var noSettingMsg = "QC PDF export requested but no QC PDF export setting is configured (Settings > QC Option Sets). Skipping PDF export.";
                                        Logger.LogWarning(noSettingMsg);
                                        if (ExtApp.thisApp.sl != null)
                                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", noSettingMsg));
                                    }
                                    else
                                    {
                                        // The setting's tuple supplies the view sheet set id as
                                        // Item1 and the PDF export settings id as Item2.
                                        var qcPdfOverride = new QcPdfExportOverride
                                        {
                                            ViewSheetSetId = qcPdfExportSettingId.Item1,
                                            ExportPDFSettingsId = qcPdfExportSettingId.Item2
                                        };

                                        // PDFs for the set are published into projFolder2 with the
                                        // set code, using the override above.
                                        SolveTools.PublishFormat_DWF_DWFx_PDF(projFolder2.FullName, oSet.Code, OptSels, currDoc, projectDoc, projFile, false, false, true, false, null, false, null, qcPdfOverride);
                                    }
                                }

                                // Purge unused elements when the setting is on
                                try
                                {
                                    // Purging runs only when the copy's PurgeAfterSolve setting is
                                    // on. All purgeable ids are deleted in one transaction, and
                                    // any failure is logged so the save below still runs.
                                    if (purgeAfterSolveOn)
                                    {
                                        ICollection<ElementId> pgIds = null;
                                        // GetPurgeableElements fills pgIds through ref and returns
                                        // whether it succeeded. An empty list opens no
                                        // transaction.
                                        if (PurgeTools.GetPurgeableElements(projectDoc, ref pgIds))
                                        {
                                            if (pgIds.Count > 0)
                                            {
                                                using (Transaction tr = new Transaction(projectDoc, "Purge Unused"))
                                                {
                                                    tr.Start();
                                                    projectDoc.Delete(pgIds);
                                                    tr.Commit();
                                                }
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    Logger.LogWarning(ex);
                                }

                                try
                                {
                                    // The solved-project XML is written for solveFile and the
                                    // project file. A failure here is only logged.
                                    SolveOptionSetsService.SaveSolvedProjectXml(solveFile, projFile);
                                }
                                catch (Exception ex)
                                {
                                    Logger.LogWarning(ex);
                                }

                                // Export Pipeline Connect
                                try
                                {
                                    if (ExportXray && SettingTools.IsXrayInstalled())
                                    {
                                        if (!xrayFolder.Exists) xrayFolder.Create();
                                        // only export X-Ray for any option sets that are marked for X-Ray export
                                        if (oSet != null && oSet.ForMaterials)
                                        {
                                            // The Xray export runs only for sets marked
                                            // ForMaterials, into the shared Xray folder, under a
                                            // name built from the set, the file, the document and
                                            // the mirror flag.
                                            string xrayFullPath = GenerateXrayExportFileName(xrayFolder, oSet, projFile, projectDoc, Mirror);
                                            SolveTools.XrayCollect(projectDoc, xrayFullPath, oSet, projSet);
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error exporting Pipeline Connect : " + ex.Message));
                                    Logger.LogWarning(ex);
                                }

                                // FBX and IFC exports go to solveFile in projFolder2 and are
                                // skipped for cloud files on a token run.
                                if (!cloudModel_isComplete)
                                {
                                    if (ExportFBX)
                                        SolveTools.ExportFBXViews(projectDoc, new FileInfo(solveFile.FullName));

                                    if (ExportIFC)
                                        SolveTools.ExportIFCViews(projectDoc, new FileInfo(solveFile.FullName));
                                }

                                // Write the purged model to the tmp-purged path, otherwise just save
                                try
                                {
                                    // The nested if/else has no braces. The first else belongs to
                                    // the IsWorkshared test and the second to purgeAfterSolveOn.
                                    // With purging on, the model is saved as (Tmp-Purged), as
                                    // central when workshared. Otherwise it is saved in place at
                                    // the (Tmp) path.
                                    if (purgeAfterSolveOn)
                                        if (projectDoc.IsWorkshared)
                                            projectDoc.SaveAs(ModelPathUtils.ConvertUserVisiblePathToModelPath(purgedPath.FullName), saveASopts);
                                        else
                                            projectDoc.SaveAs(purgedPath.FullName);
                                    else
                                        projectDoc.Save();
                                }
                                catch (Exception ex)
                                {
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while saving the solved model"));
                                    Logger.LogDebug("Failed to save document. Exception: " + ex.Message);
                                    Logger.LogWarning(ex);
                                }

                                try
                                {
                                    // A workshared model is also saved as central straight to the
                                    // final path. A non-workshared model reaches the final path by
                                    // a file copy after closing.
                                    if (projectDoc.IsWorkshared)
                                        projectDoc.SaveAs(ModelPathUtils.ConvertUserVisiblePathToModelPath(localSolveCloudFile.FullName), saveASopts);
                                }
                                catch (Exception ex)
                                {
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while saving the solved model"));
                                    Logger.LogDebug("Failed to save document. Exception: " + ex.Message);
                                    Logger.LogWarning(ex);
                                }
                            }

                            // IsWorkshared is read before closing, because the document object
                            // cannot be used after the close.
                            bool isWorkshared = projectDoc.IsWorkshared;

                            // Close and save
                            try
                            {
                                // The copy is closed before its file is copied, so the saved file
                                // is free to copy. A close failure is recorded and the copy is
                                // still attempted.
                                SolveTools.CloseCurrentDocument(app, currDoc, projectDoc, false);
                            }
                            catch (Exception ex)
                            {
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while closing the solved model"));
                                Logger.LogDebug("Failed to close model. Exception: " + ex.Message);
                                Logger.LogWarning(ex);
                            }

                            // Revit can return a different final filetype extension after save than we actually want.
                            // Make sure to copy over whichever one we want. (and get rid of the temporary one)
                            if (!isWorkshared)
                            {
                                // A non-workshared model's final file comes from the purged save
                                // when it exists, otherwise from the (Tmp) file, overwriting the
                                // final file and clearing read-only.
                                try
                                {
                                    // A missing purged file, for example after a failed SaveAs,
                                    // falls back to the (Tmp) copy.
                                    if (purgeAfterSolveOn && File.Exists(purgedPath.FullName))
                                    {
                                        var sFile = new FileInfo(purgedPath.FullName);
                                        sFile.CopyTo(localSolveCloudFile.FullName, true);
                                        FileTools.ClearReadOnlyAttribute(localSolveCloudFile.FullName);
                                    }
                                    else
                                    {
                                        var sFile = new FileInfo(tmpOptSetOptPath.FullName);
                                        sFile.CopyTo(localSolveCloudFile.FullName, true);
                                        FileTools.ClearReadOnlyAttribute(localSolveCloudFile.FullName);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // handle file in use exception (e.g. ipad upload)
                                    ExtApp.thisApp.sl.Failed = true;
                                    // When the copy fails the file is logged as failed and
                                    // skipped. Its temporary files are then not added for
                                    // deletion, and no upload item is queued.
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error saving solved project: " + ex.Message));
                                    SolveTools.WriteSolveLog(projDir, oSet, projFile, localSolveCloudFile, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, ExportPDF);
                                    UpdateSolveProgress(SolveOptionSetsProgress);
                                    continue;
                                }
                            }

                            // The temporary model files are deleted only after all sets finish.
                            // The purged file is added only when it was created.
                            if (purgeAfterSolveOn && File.Exists(purgedPath.FullName))
                            {
                                temporaryFilesToDeleteAtTheEnd.Add(purgedPath);
                                temporaryFilesToDeleteAtTheEnd.Add(tmpOptSetOptPath);
                            }
                            else
                                temporaryFilesToDeleteAtTheEnd.Add(tmpOptSetOptPath);


                            // The search adds a wildcard before ".rvt", so numbered copies such as
                            // "House-OS1(Tmp).0001.rvt" are also queued for deletion.
                            FileInfo[] tmpFiles = projFolder2.GetFiles(tmpOptSetOptPath.Name.Replace(oSet.Code + "(Tmp).rvt", oSet.Code + "(Tmp).*.rvt")); // need to add * wildcard to search patterns because it could be (at least) .##.rvt or .(0001).rvt
                            for (int tmp = 0; tmp < tmpFiles.Length; tmp++)
                            {
                                FileInfo tmpFile = tmpFiles[tmp];
                                try
                                {
                                    temporaryFilesToDeleteAtTheEnd.Add(tmpFile);
                                }
                                catch (Exception ex)
                                {
                                    Logger.LogWarning(ex);
                                }
                            }

                            // Backup folders of the temporary copies, ending in "(Tmp)_backup" or
                            // "(Tmp-Purged)_backup", are added to the keep-list.
                            filesToAvoidBackupCleanUp.AddRange(projFolder2.GetDirectories().Where(x => x.Name.EndsWith("(Tmp-Purged)_backup") || x.Name.EndsWith("(Tmp)_backup")).Select(x => x.Name).ToList());

                            // The set's keep-list and every subfolder of projFolder2 are recorded
                            // once for each file, so the final cleanup sees folders from all sets.
                            filesToAvoidBackupCleanUp_forEachOptionSet.Add(filesToAvoidBackupCleanUp);

                            DirectoryInfo[] filesToAvoidBackupCleanUp_AndCurrentDir = projFolder2.GetDirectories();
                            allSettingsFolderContents.AddRange(filesToAvoidBackupCleanUp_AndCurrentDir);


                            // If CloudModel then upload the solved project to Autodesk Docs, and if the original was cloud, link it
                            if (save_isComplete || CloudModel_isComplete)
                            {
                                // The upload item also carries ExportViews, the option set and the
                                // project file alongside the per-file mirror flag.
                                bool mirror_isComplete = Mirror;
                                if (projFile.DontMirror) mirror_isComplete = false;

                                // The local export path solveFile and the saved model
                                // localSolveCloudFile are both recorded on the item.
                                SolveRevitItem cloudILCreateSolve = new SolveRevitItem(request, lspecFile, new FileInfo(solveFile.FullName), localSolveCloudFile, mirror_isComplete, ExportFBX, ExportIFC);
                                cloudILCreateSolve.ExportViews = ExportViews;
                                cloudILCreateSolve.OptSet = oSet;
                                cloudILCreateSolve.ProjectFile = projFile;

                                // As in the other branches, a no-token cloud file dequeues the
                                // front entry and serializes it to file. A token run leaves the
                                // item queued for the upload after the loops.
                                APSTools.CloudModelUploadList.Enqueue(cloudILCreateSolve);
                                if (save_isComplete)
                                {
                                    SolveRevitItem solveItem = APSTools.CloudModelUploadList.Dequeue();
                                    solveItem.SerializeObjectToFile();
                                }

                                // The cleanup id comes from the saved model's path and is added
                                // only once.
                                if (CloudModel_isComplete && useVersionLimit)
                                {
                                    string id = SolveTools.GetCleanupFolderId(lspecFile, localSolveCloudFile);
                                    if (!folderPathsToCleanup.Contains(id))
                                        folderPathsToCleanup.Add(id);
                                }
                            }

                            // Write Log
                            SolveTools.WriteSolveLog(projDir, oSet, projFile, localSolveCloudFile, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, ExportPDF);
                            UpdateSolveProgress(SolveOptionSetsProgress);

                            // A cancel checked after each file returns at once. That return skips
                            // link reloading, upload, temporary-file deletion and backup cleanup.
                            if (SolveOptionSetsProgress.AbortSolve)
                            {
                                SolveOptionSetsProgress.Message = "Canceled";
                                return;
                            }
                        }

                        // With a single selected file, the definition document processed at the
                        // start of the set is closed afterwards, but only when the processing
                        // result asks for it.
                        if (firstProcessedProject != null && SelProjectFiles.Count == 1)
                        {
                            try
                            {
                                var definitionDoc = firstProcessedProject.ProcessedDocument;
                                if (firstProcessedProject.ShouldCloseDocument)
                                    SolveTools.CloseCurrentDocument(app, currDoc, definitionDoc, false);
                            }
                            catch (Exception ex)
                            {
                                Logger.LogDebug("Failed to close model. Exception: " + ex.Message);
                                Logger.LogWarning(ex);
                            }
                        }
                    }

                    // Reload the unloaded links to project files
                    foreach (Document projDoc in app.Application.Documents)
                    {
                        // After all sets, links still unloaded whose path contains a spec project
                        // file name are reloaded, one at a time, with failures logged.
                        if (!projDoc.IsValidObject || projDoc.IsLinked) continue;
                        var links = new FilteredElementCollector(projDoc);
                        links.OfClass(typeof(RevitLinkType));
                        foreach (RevitLinkType link in links)
                        {
                            if (link.IsExternalFileReference() && !link.IsNestedLink && link.GetExternalFileReference().GetLinkedFileStatus() == LinkedFileStatus.Unloaded)
                            {
                                var extModelPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(link.GetExternalFileReference().GetAbsolutePath());
                                if (projFileReferences.Where(f => extModelPath.Contains(f.FileName)).Count() > 0)
                                {
                                    try
                                    {
                                        link.Reload();
                                    }
                                    catch (Exception ex)
                                    {
                                        Logger.LogWarning(ex);
                                    }
                                }
                            }
                        }
                    }

                    // A cloud run with a token uploads the queued models, then the other output
                    // files. This branch passes false and OptSets to UploadNonRevitFiles instead
                    // of true and null, then prunes old versions.
                    if (CloudModel_isComplete)
                    {
                        SolveOptionSetsProgress.Message = "Uploading";
                        SolveTools.ExportSolvedCloudModel(lspecFile, app, currDoc, null, true, null);
                        bool wantXray = ExportXray && SettingTools.IsXrayInstalled();
                        SolveTools.UploadNonRevitFiles(app, lspecFile, projDir, false, OptSets, wantXray);
                        SolveTools.PerformVersionLimitCleanup(lspecFile, folderPathsToCleanup);
                    }

                    // The progress is marked finished with a finish time.
                    SolveOptionSetsProgress.Message = "";
                    SolveOptionSetsProgress.IsSolving = false;
                    SolveOptionSetsProgress.FinishTime = DateAndTime.Now;
                    // AbortSolve is left true once the run has finished.
                    SolveOptionSetsProgress.AbortSolve = true;
                    SolveOptionSetsProgress.WakeUp();

                    // The temporary (Tmp), (Tmp-Purged) and numbered copies are deleted only now,
                    // after every save, copy and upload step. A failed delete is logged and the
                    // rest continue.
                    foreach (var file in temporaryFilesToDeleteAtTheEnd)
                    {
                        try
                        {
                            file.Delete();
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }

                    // Backup cleanup runs once for each recorded keep-list, over the subfolders of
                    // every option-set folder visited in this run.
                    for (int fpath = 0; fpath <= filesToAvoidBackupCleanUp_forEachOptionSet.Count - 1; fpath++)
                    {
                        SolveTools.DeleteUnusedBackupFolders(filesToAvoidBackupCleanUp_forEachOptionSet[fpath], allSettingsFolderContents.ToArray(), ExtApp.thisApp.sl);
                    }
                }
                #endregion Solve OptionSets

                #region SolveLot
                else if (request == SolveRequest.SolveLot)
                {
                    // The lot solve is handed to SolveLotStrategy with the multiple-projects
                    // progress object and is awaited.
                    ISolveStrategy solveLotStrategy = new SolveLotStrategy();
                    await solveLotStrategy.Execute(app, dn, SolveMultipleProjectsProgress);
                }
                #endregion
            }
            catch (Exception ex)
            {
                // This is the last net for every branch: it switches warning suppression off
                // and logs.
                ExtApp.thisApp.IgnoreWarnings = false;
                // Only the two warning flags are reset here. Progress objects, RollBackFailures
                // and any links unloaded by the branch are left as the branch left them.
                ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
                Logger.LogCritical($"Error in {nameof(SolveHandler)}.Execute", ex);
            }
            // The shared log reference is cleared after a branch completes or an exception is
            // caught. Branches that return early inside the try do not reach this line.
            ExtApp.thisApp.sl = null;
        }
    }
}
