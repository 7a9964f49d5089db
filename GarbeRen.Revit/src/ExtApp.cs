/*
 * Part of the Revit external application that keeps the shared state the add-in's windows and
 * commands rely on, and the event handlers that act on it. References to open dialogs, progress
 * windows and panels are kept in public fields, and null means the window is not open. The
 * handlers read these fields together with the license flag QlmValid. With them they decide how
 * Revit failures are handled, which Revit task dialogs are answered automatically, whether a
 * document may close or save, and which modeless dialogs stay enabled when the view changes.
 * RegisterGarbeRenPanels creates the dockable panes and their external events at startup. The save
 * and view handlers dereference EditOptionsPanel and QuickSheetsPanel without a null check, so
 * they rely on that registration having succeeded.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.QLM;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.EditLinkedProject.Services;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.Factories;

namespace GarbeRen.Revit
{
    public partial class ExtApp : IExternalApplication
    {

        #region Constants
        private const string DimLines16Image = "GarbeRen.Revit.dim-lines-16.png";
        private const string DimLinesImage = "GarbeRen.Revit.dim-lines-16.png";
        /// <summary>
        /// Updater whose per-document triggers RefreshSolTableTrigger rebinds; while it is null
        /// that method returns without doing anything.
        /// </summary>
        private SelectedOptionsListSizeUpdater _solTableSizeUpdater;
        #endregion

        #region Fields
        /// <summary>
        /// Window and dialog references below stay null until the matching command opens one;
        /// several handlers treat a non-null progress window as a sign that a run is active.
        /// </summary>
        public Views.EditOptionsPanel EditOptionsPanel;
        public Views.QuickSheetsPanel QuickSheetsPanel;
        public Views.ServerPanel ServerPanel;
        public GarbeRen.Common.Models.Server Server;
        public ProgressBarDialog ProgressDialog;
        public SelObjectOpt SelObjectOpt;
        public EditObjectOpt EditObjectOpt;
        public SelTransformOpt SelTransformOpt;
        public EditTransformOpt EditTransformOpt;
        public SelLinkedFileOpt SelLinkedFileOpt;
        public EditLinkedFileOpt EditLinkedFileOpt;
        public CopyDialog CopyDialog;
        public EditPropertyOpt EditPropertyOpt;
        public SelPropertyOpt SelPropertyOpt;
        public EditTextOpt EditTextOpt;
        public SelTextOpt SelTextOpt;
        public Views.EditScopeBoxOpt EditScopeBoxOpt;
        public ReverseSolveInPlaceProgress ReverseSolveInPlaceProgress;
        public SolveInPlaceProgress SolveInPlaceProgress;
        public SolveInPlaceProgressPartial SolveInPlaceProgressPartial;
        public SolveProjectProgress SolveProjectProgress;
        public SolveMultipleProjectsProgress SolveMultipleProjectsProgress;
        public SolveOptionSetsProgress SolveOptionSetsProgress;
        public SolveMultiFamilyProgress SolveMultiFamilyProgress;
        public SelExtOpeningAutoDim SelExtOpeningAutoDim;
        public Views.EditExtOpeningAutoDim EditExtOpeningAutoDim;
        public Views.EditIntAutoDimLine EditIntAutoDimLine;
        public Views.SelIntAutoDimWallOverride SelIntAutoDimWallOverride;
        public Views.EditIntAutoDimWallOverride EditIntAutoDimWallOverride;
        public Views.ViewSectionMarker ViewSectionMarker;
        public Views.ServerMonitor ServerMonitor;
        public Views.EditDetailBubble EditDetailBubble;
        public Views.ReplaceViewDrafting ReplaceViewDrafting;
        public Views.ReviewDetailAssociations ReviewDetailAssociations;
        public Views.DetailBrowser DetailBrowser;
        public Views.SolveInPlacePartialView SolveInPlacePartialView;
        /// <summary>
        /// Failure-handling switches read by CheckWarnings; RollBackFailures is tested first and
        /// wins over the two ignore options when more than one is set.
        /// </summary>
        public bool IgnoreWarnings;
        public bool IgnoreWarningsWithoutResolutions;
        public bool RollBackFailures;
        /// <summary>
        /// When set, CheckWarnings appends every Revit failure message it sees to this log.
        /// </summary>
        public Models.SolveLog sl;
        public LicenseValidator lv;
        public string QlmSettingsFileName;
        public string QlmSettingsFilePath;
        public string ReleaseNotesURL;
        public List<string> TempJobFolders;
        /// <summary>
        /// License state gate: CheckWarnings and DialogBoxShowing do nothing while it is false, and
        /// ViewActivated hides the panes instead.
        /// </summary>
        public bool QlmValid;
        public bool RdoConverterLicensed;
        /// <summary>
        /// One-shot flag consumed by DialogBoxShowing: it picks the first choice on the next mirror
        /// prompt and is then cleared.
        /// </summary>
        public bool IsRotatedPlanForMirror;
        /// <summary>
        /// While true, ExecuteIdleSolve returns without queuing a solve.
        /// </summary>
        public bool IsPostCommandMirrorRunning;
        public IOptionSetFile optionSetFileDao;
        #endregion

        #region Instantiation

        internal static ExtApp thisApp = null;

        /// <summary>
        /// This is the public constructor for the GarbeRen External Application
        /// </summary>
        public ExtApp()
        {
            EditOptionsPanel = null;
            QuickSheetsPanel = null;
            ServerPanel = null;
            Server = null;
            ProgressDialog = null;
            SelObjectOpt = null;
            EditObjectOpt = null;
            SelTransformOpt = null;
            EditTransformOpt = null;
            SelLinkedFileOpt = null;
            EditLinkedFileOpt = null;
            CopyDialog = null;
            EditPropertyOpt = null;
            SelPropertyOpt = null;
            EditTextOpt = null;
            SelTextOpt = null;
            EditScopeBoxOpt = null;
            ReverseSolveInPlaceProgress = null;
            SolveInPlaceProgress = null;
            SolveInPlaceProgressPartial = null;
            SolveProjectProgress = null;
            SolveMultipleProjectsProgress = null;
            SolveOptionSetsProgress = null;
            SolveMultiFamilyProgress = null;
            SelExtOpeningAutoDim = null;
            EditExtOpeningAutoDim = null;
            EditIntAutoDimLine = null;
            SelIntAutoDimWallOverride = null;
            EditIntAutoDimWallOverride = null;
            ViewSectionMarker = null;
            ServerMonitor = null;
            EditDetailBubble = null;
            ReplaceViewDrafting = null;
            ReviewDetailAssociations = null;
            DetailBrowser = null;
            SolveInPlacePartialView = null;
            IgnoreWarnings = false;
            IgnoreWarningsWithoutResolutions = false;
            RollBackFailures = false;
            lv = null;
            QlmSettingsFileName = $"GarbeRen for Revit 1.0.lw.xml";
            QlmSettingsFilePath = "";
            ReleaseNotesURL = "https://help.vendor.example/garberen/release-notes/";
            // Starts empty so callers can add folders without a null check.
            TempJobFolders = new List<string>();
            QlmValid = false;
            RdoConverterLicensed = false;
            IsRotatedPlanForMirror = false;
            IsPostCommandMirrorRunning = false;
        }
        #endregion

        #region Event Handlers

        /// <summary>
        /// Custom event handler for failure processing events triggered from Revit
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event data.</param>
        private void CheckWarnings(object sender, FailuresProcessingEventArgs e)
        {
            // Without a valid license the event is left untouched and Revit applies its normal
            // failure handling.
            if (!QlmValid) return;
            FailuresAccessor fa = e.GetFailuresAccessor();
            if (sl != null)
            {
                // Each message is copied in its own try block, so one message that fails to clone
                // or convert is logged and the rest are still recorded.
                foreach (FailureMessageAccessor fma in fa.GetFailureMessages())
                    try
                    {
                        sl.RevitFailureMessages.Add(new FailureMessageModel(fa.GetDocument(), fma.CloneFailureMessage()));
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
            }
            if (RollBackFailures)
            {
                // Rollback is only requested when there is at least one failure message; otherwise
                // the transaction continues unchanged.
                if (0 < fa.GetFailureMessages().Count)
                {
                    FailureHandlingOptions fho = fa.GetFailureHandlingOptions();
                    // Clearing after rollback stops the rolled-back failures from being shown to
                    // the user afterwards.
                    fho.SetClearAfterRollback(true);
                    fa.SetFailureHandlingOptions(fho);
                    fa.DeleteAllWarnings();
                    e.SetProcessingResult(FailureProcessingResult.ProceedWithRollBack);
                }
            }
            else if (IgnoreWarnings || ServerPanel != null && ServerPanel.IsProcessing)
            {
                fa.DeleteAllWarnings();
                // Messages are read after the warnings are deleted, so this list holds only the
                // failures that remain, such as errors.
                IList<FailureMessageAccessor> fails = fa.GetFailureMessages();
                int resolved = 0;
                foreach (FailureMessageAccessor fa1 in fails)
                {
                    // Failures without a resolution are skipped and stay for Revit to report.
                    if (!fa1.HasResolutions()) continue;
                    fa.ResolveFailure(fa1);
                    resolved++;
                }
                // Continue is returned only if something was resolved; for example, two errors
                // with one resolvable gives resolved = 1 and Continue, while zero leaves the
                // default result.
                if (0 < resolved) e.SetProcessingResult(FailureProcessingResult.Continue);
            }
            else if (IgnoreWarningsWithoutResolutions)
            {
                // Warnings with no resolution are gathered first and deleted in a second pass;
                // warnings that do offer a resolution are left in place.
                List<FailureMessageAccessor> fail = new List<FailureMessageAccessor>();
                foreach (FailureMessageAccessor fmAccessor2 in fa.GetFailureMessages(FailureSeverity.Warning))
                {
                    if (!fmAccessor2.HasResolutions()) fail.Add(fmAccessor2);
                }
                foreach (FailureMessageAccessor fma2 in fail)
                {
                    fa.DeleteWarning(fma2);
                }
            }
        }

        /// <summary>
        /// Allows the GarbeRen Server to handle common crash situations triggered from Revit
        /// </summary>
        /// <param name="Sender">Event sender.</param>
        /// <param name="e">Event data.</param>
        private void DialogBoxShowing(object Sender, DialogBoxShowingEventArgs e)
        {
            if (!QlmValid) return;
            // The add-in counts as busy while any solve progress window is open, the server panel
            // is processing, or an edit-linked-project session is active.
            bool garberenActive = SolveProjectProgress != null || SolveInPlaceProgress != null || SolveMultipleProjectsProgress != null || SolveOptionSetsProgress != null ||
                SolveMultiFamilyProgress != null || (ServerPanel != null && ServerPanel.IsProcessing) || EditLinkedProjectSession.HasActiveSession();
            // Only task dialogs shown while the add-in is busy are answered; other dialogs, and
            // dialog ids not listed below, reach the user as usual.
            if (e is TaskDialogShowingEventArgs t && garberenActive)
                switch (e.DialogId)
                {
                    case "TaskDialog_Unresolved_References":
                        // CommandLink2 selects the dialog's second command link, so the prompt is
                        // answered without user input during a run.
                        t.OverrideResult((int)TaskDialogResult.CommandLink2);
                        break;
                    case "TaskDialog_Printing_Setting_Changed_For_Shaded_Views":
                        t.OverrideResult((int)TaskDialogResult.CommandLink2);
                        break;
                    case "TaskDialog_Mirror_Project":
                        // For a rotated-plan mirror the first command link is chosen once, and the
                        // flag is reset so any later mirror prompt falls back to the second link.
                        if (IsRotatedPlanForMirror)
                        {
                            t.OverrideResult((int)TaskDialogResult.CommandLink1);
                            IsRotatedPlanForMirror = false;
                        }
                        else
                        {
                            t.OverrideResult((int)TaskDialogResult.CommandLink2);
                        }
                        break;
                }
        }

        /// <summary>
        /// Keeps track for the GarbeRen Server when a Project is saved
        /// </summary>
        /// <param name="Sender">Event sender.</param>
        /// <param name="e">Event data.</param>
        private void DocSaved(object Sender, DocumentSavedEventArgs e)
        {
            // Keeps both panels pointing at the path the document was just saved to.
            EditOptionsPanel.DocPath = e.Document.PathName;
            QuickSheetsPanel.DocPath = e.Document.PathName;
        }

        /// <summary>
        /// Keeps track for the GarbeRen Server when a Project is saved as a new project file
        /// </summary>
        /// <param name="Sender">Event sender.</param>
        /// <param name="e">Event data.</param>
        private void DocSavedAs(object Sender, DocumentSavedAsEventArgs e)
        {
            // After Save As the document has a new path, and the panels follow it here.
            EditOptionsPanel.DocPath = e.Document.PathName;
            QuickSheetsPanel.DocPath = e.Document.PathName;
        }

        /// <summary>
        /// Keeps track for the GarbeRen Server when a Project is Closed
        /// </summary>
        /// <param name="Sender">Event sender.</param>
        /// <param name="e">Event data.</param>
        private void DocClosed(object Sender, DocumentClosedEventArgs e)
        {
            try
            {
                // The sender of this event is the Revit Application, which is wrapped to reach the
                // open document count.
                UIApplication uiapp = new UIApplication((Autodesk.Revit.ApplicationServices.Application)Sender);
                // The server is stopped only when the last document has closed and a server panel
                // exists, which is only the case under a server license.
                if (uiapp.Application.Documents.Size < 1 && ServerPanel != null) ServerPanel.StopServer();
                ShowRestoreModelBarCommand srmc = new ShowRestoreModelBarCommand();
                srmc.HideOptBar();
                // The restore-model bar is hidden and the IsSIP flag reset so no state carries
                // over to the next document.
                GarbeRenAvailable.IsSIP = false;
            }
            catch (Exception e1)
            {
                Logger.LogWarning(e1);
            }
        }

        private void DocClosing(object Sender, DocumentClosingEventArgs e)
        {
            try
            {
                // Closing is cancelled while a Detail Browser or Review Detail Associations window
                // is still open, and the user is told to close those first.
                if (DetailBrowser != null || ReviewDetailAssociations != null)
                {
                    e.Cancel();
                    System.Windows.MessageBox.Show("Before closing the active project, please ensure that all Detail Management commands are properly closed to avoid data loss and inconsistencies.", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
                }
            }
            catch (Exception c1)
            {
                Logger.LogWarning(c1);
            }
        }

        private void DocOpened(object sender, DocumentOpenedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ExtApp)}.{nameof(DocOpened)}");
            try
            {
                // Every opened document gets its updater trigger bound to the family types it
                // currently contains.
                RefreshSolTableTrigger(e.Document);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        internal void RefreshSolTableTrigger(Document doc)
        {
            Logger.LogDebug($"{nameof(ExtApp)}.{nameof(RefreshSolTableTrigger)}");
            // Family documents, a null document, or an updater that was never created are skipped.
            if (_solTableSizeUpdater == null || doc == null || doc.IsFamilyDocument)
                return;
            try
            {
                // Remove existing exact triggers for our updater in this doc, then rebind to all matching symbols found now
                UpdaterId updaterId = _solTableSizeUpdater.GetUpdaterId();
                // Existing triggers for this updater in the document are removed first, so
                // repeated calls replace the binding instead of adding duplicates.
                UpdaterRegistry.RemoveDocumentTriggers(updaterId, doc);

                // Collects the ids of every family type whose family name matches the
                // selected-options list family.
                List<ElementId> fsIds = new FilteredElementCollector(doc)
                    .OfClass(typeof(FamilySymbol))
                    .Cast<FamilySymbol>()
                    .Where(fs => fs.Family != null && fs.Family.Name == ConstDefaults.SelectedOptionsListFamilyName)
                    .Select(fs => fs.Id)
                    .ToList();
                // With no matching types nothing is rebound, and because the old triggers were
                // already removed the updater stays silent in this document.
                if (fsIds.Count == 0)
                {
                    return;
                }

                ElementFilter exactFilter;
                // One type uses a single instance filter; several are OR-ed, for example three
                // types give three FamilyInstanceFilters inside one LogicalOrFilter.
                if (fsIds.Count == 1)
                    exactFilter = new FamilyInstanceFilter(doc, fsIds[0]);
                else
                {
                    List<ElementFilter> instFilters = new List<ElementFilter>();
                    foreach (ElementId fs in fsIds)
                        instFilters.Add(new FamilyInstanceFilter(doc, fs));
                    exactFilter = new LogicalOrFilter(instFilters);
                }
                // The trigger fires only when matching instances are added, not when they are
                // changed or deleted.
                UpdaterRegistry.AddTrigger(updaterId, doc, exactFilter, Element.GetChangeTypeElementAddition());
                Logger.LogInfo($"{nameof(SelectedOptionsListSizeUpdater)}: bound exact trigger for {fsIds.Count} symbol(s) in '{doc.Title}'");
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }


        /// <summary>
        /// Custom event handler for view tab changes that disables buttons that require being on plan level view
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event data.</param>
        private void ViewActivated(object sender, ViewActivatedEventArgs e)
        {
            // The sender of this event is the UIApplication, which HideGarbeRenPanels needs.
            UIApplication uiapp = (UIApplication)sender;
            // Panes are hidden again on every view change while the license is invalid, so
            // reopening them by hand does not last.
            if (!QlmValid)
                HideGarbeRenPanels(uiapp);
            string s = e.CurrentActiveView.Document.PathName;
            // Panel paths are updated only when they differ from the active document's path.
            if (EditOptionsPanel.DocPath != s) EditOptionsPanel.DocPath = s;
            if (QuickSheetsPanel.DocPath != s) QuickSheetsPanel.DocPath = s;
            // The section marker window belongs to one document and is closed, by a
            // case-insensitive path comparison, when a view of another document becomes active.
            if (ViewSectionMarker != null && ViewSectionMarker.doc.PathName.ToLower() != s.ToLower()) ViewSectionMarker.Close();
            // Each view-bound dialog below is enabled only while the view it was opened from is
            // active, so its edits cannot be applied to another view.
            if (SelTransformOpt != null) if (SelTransformOpt.ActiveView.Id == e.CurrentActiveView.Id) SelTransformOpt.IsEnabled = true; else SelTransformOpt.IsEnabled = false;
            if (EditTransformOpt != null) if (EditTransformOpt.ActiveView.Id == e.CurrentActiveView.Id) EditTransformOpt.IsEnabled = true; else EditTransformOpt.IsEnabled = false;
            if (CopyDialog != null) if (CopyDialog.ActiveView.Id == e.CurrentActiveView.Id) CopyDialog.IsEnabled = true; else CopyDialog.IsEnabled = false;
            // Property editing also stays enabled in any view when the element being edited is the
            // project information or a view, because those are not tied to the dialog's view.
            if (EditPropertyOpt != null) if ((EditPropertyOpt.ActiveView.Id == e.CurrentActiveView.Id || EditPropertyOpt.EditOpt.Elem is ProjectInfo) || EditPropertyOpt.EditOpt.Elem is View) EditPropertyOpt.IsEnabled = true; else EditPropertyOpt.IsEnabled = false;
            if (EditScopeBoxOpt != null) if (EditScopeBoxOpt.ActiveView.Id == e.CurrentActiveView.Id) EditScopeBoxOpt.IsEnabled = true; else EditScopeBoxOpt.IsEnabled = false;
        }

        /// <summary>
        /// Event handler that keeps track when the GarbeRen Server pane is closed by the user
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event data.</param>
        private void DockPaneVisChange(object sender, DockableFrameVisibilityChangedEventArgs e)
        {
            // The pane Guid is rebuilt as lower-case text in braces so it can be compared with the
            // stored string id. The server is stopped only when the server pane is hidden.
            if (!e.DockableFrameShown && "{" + $"{e.PaneId.Guid}".ToLower() + "}" == GarbeRenDefaults.ServerPaletteId.ToLower())
                ServerPanel.StopServer();
        }

        #endregion

        #region Utility Methods
        /// <summary>
        /// Wraps a GDI bitmap handle as a WPF BitmapSource using the whole image (Int32Rect.Empty)
        /// and default size options.
        /// </summary>
        private System.Windows.Media.Imaging.BitmapSource GetImage(IntPtr bm)
        {
            System.Windows.Media.Imaging.BitmapSource retval = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(bm, IntPtr.Zero,
              System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
            return retval;
        }

        /// <summary>
        /// Loads an image from this assembly's manifest resources by full resource name; any
        /// failure, including a missing resource, gives null, so callers must allow for null.
        /// </summary>
        private static System.Windows.Media.Imaging.BitmapSource GetEmbeddedImage(String name)
        {
            System.Windows.Media.Imaging.BitmapSource img;
            try
            {
                Assembly a = Assembly.GetExecutingAssembly();
                System.IO.Stream s = a.GetManifestResourceStream(name);
                img = System.Windows.Media.Imaging.BitmapFrame.Create(s);
            }
            catch (Exception)
            {
                img = null;
            }
            return img;
        }

        /// <summary>
        /// Creates the Option Palette, Quick Sheets Window and Server Window and registers them with the Revit application
        /// </summary>
        /// <param name="uiapp">Revit UI control application</param>
        public void RegisterGarbeRenPanels(UIControlledApplication uiapp)
        {
            // Each pane is registered in its own try block, so a failure in one is logged and the
            // others are still registered.
            try
            {
                EditOptionsPanel = new Views.EditOptionsPanel();
                EditOptionPanelHandler m_Handler1 = new EditOptionPanelHandler();
                // The panes are modeless, so they raise this external event to get the handler run
                // in a context where Revit allows API calls.
                ExternalEvent m_ExEvent1 = ExternalEvent.Create(m_Handler1);
                EditOptionsPanel.m_Handler = m_Handler1;
                EditOptionsPanel.m_ExEvent = m_ExEvent1;
                // The fixed Guid strings used for pane ids are the same ones HideGarbeRenPanels
                // uses to find the panes again.
                DockablePaneId dpId1 = new DockablePaneId(new Guid(GarbeRenDefaults.EditOptionsPaletteId));
                uiapp.RegisterDockablePane(dpId1, "Options Palette", EditOptionsPanel);
            }
            catch (Exception e)
            {
                Logger.LogWarning(e);
            }
            try
            {
                QuickSheetsPanel = new Views.QuickSheetsPanel();
                QuickSheetsHandler m_Handler3 = new QuickSheetsHandler();
                ExternalEvent m_ExEvent3 = ExternalEvent.Create(m_Handler3);
                QuickSheetsPanel.m_Handler = m_Handler3;
                QuickSheetsPanel.m_ExEvent = m_ExEvent3;
                DockablePaneId dpId3 = new DockablePaneId(new Guid(GarbeRenDefaults.QuickSheetsPaletteId));
                uiapp.RegisterDockablePane(dpId3, "Quick Sheets", QuickSheetsPanel);
            }
            catch (Exception e)
            {
                Logger.LogWarning(e);
            }
            bool autostart = false;
            // A missing or unparsable AutoStartRemote setting leaves autostart false.
            bool.TryParse(SettingTools.GetAppSetting("AutoStartRemote"), out autostart);
            try
            {
                // The server pane is created only under a server license; otherwise ServerPanel
                // stays null, which DialogBoxShowing and CheckWarnings check for.
                if (LicenseTools.IsServer(lv))
                {
                    ServerPanel = new Views.ServerPanel();
                    ServerPanelHandler m_Handler2 = new ServerPanelHandler();
                    ExternalEvent m_ExEvent2 = ExternalEvent.Create(m_Handler2);
                    ServerPanel.m_Handler = m_Handler2;
                    ServerPanel.m_ExEvent = m_ExEvent2;
                    // The server is started before the pane is registered, and only when
                    // auto-start is on and the dispatch queue folder exists.
                    if (autostart && Directory.Exists(SettingTools.GetAppSetting("DispatchQueueFolder"))) ServerPanel.StartServerCommand.Execute(null);
                    DockablePaneId dpId2 = new DockablePaneId(new Guid(GarbeRenDefaults.ServerPaletteId));
                    uiapp.RegisterDockablePane(dpId2, "GarbeRen Remote", ServerPanel);
                }
            }
            catch (Exception e)
            {
                Logger.LogWarning(e);
            }
            try
            {
                bool.TryParse(SettingTools.GetAppSetting("AutoSignIn"), out bool autoLogin);
                var executablePath = SettingTools.GetAppSetting("ACCAutoLoginExecutableLocation");

                // Auto sign-in runs only when it is enabled and the configured executable exists.
                if (autoLogin && File.Exists(executablePath))
                {
                    Process blazerPs = new Process();
                    blazerPs.StartInfo.FileName = executablePath;
                    // The "runas" verb requests elevation and needs UseShellExecute set to true;
                    // WaitForExit then blocks startup until the sign-in program exits.
                    blazerPs.StartInfo.Verb = "runas";
                    blazerPs.StartInfo.Arguments = "AutoLoginFromRevit";
                    blazerPs.StartInfo.UseShellExecute = true;
                    blazerPs.StartInfo.WorkingDirectory = "";
                    blazerPs.Start();
                    blazerPs.WaitForExit();

                    OAuthHandler authHandler = new OAuthHandler(null, null);
                    // If no user is known after sign-in, the stored tokens are copied into the
                    // current token and used to load the user profile.
                    if (OAuthHandler.User == null)
                    {
                        var tokenObj = new ACCSettings();
                        tokenObj = tokenObj.LoadSettings();
                        var cTokenObj = new TokenResponseModel();
                        cTokenObj.AccessToken = tokenObj.AccessToken;
                        cTokenObj.RefreshToken = tokenObj.RefreshToken;
                        cTokenObj.ExpiresIn = tokenObj.ExpiresIn;
                        cTokenObj.TokenType = tokenObj.TokenType;
                        TokenHandler.CurrentToken = cTokenObj;
                        authHandler.SetUserProfile(TokenHandler.CurrentToken.AccessToken);
                    }
                }
            }
            catch (Exception ex)
            {
                // With remote auto-start on, a sign-in failure sends an email through ServerTools
                // instead of writing a log warning.
                if (autostart) ServerTools.SendEmail();
                else Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Hides the GarbeRen Option Palette, Quick Sheets Window and Server Window 
        /// </summary>
        /// <param name="uiapp">Revit UI application</param>
        public void HideGarbeRenPanels(UIApplication uiapp)
        {
            // Each pane is hidden in its own try block, so a pane that cannot be found or hidden
            // does not stop the others.
            try
            {
                DockablePaneId dpId1 = new DockablePaneId(new Guid(GarbeRenDefaults.EditOptionsPaletteId));
                DockablePane p1 = uiapp.GetDockablePane(dpId1);
                p1.Hide();
            }
            catch (Exception e)
            {
                Logger.LogWarning(e);
            }
            try
            {
                DockablePaneId dpId3 = new DockablePaneId(new Guid(GarbeRenDefaults.QuickSheetsPaletteId));
                DockablePane p3 = uiapp.GetDockablePane(dpId3);
                p3.Hide();
            }
            catch (Exception e)
            {
                Logger.LogWarning(e);
            }
            try
            {
                DockablePaneId dpId2 = new DockablePaneId(new Guid(GarbeRenDefaults.ServerPaletteId));
                DockablePane p2 = uiapp.GetDockablePane(dpId2);
                p2.Hide();
            }
            catch (Exception e)
            {
                Logger.LogWarning(e);
            }
        }

        public void ExecuteIdleSolve()
        {
            // No solve is queued while the post-command mirror is running.
            if (IsPostCommandMirrorRunning) return;
            // A new handler and external event are created on every call; Raise queues the handler
            // for Revit to run when API calls are allowed.
            IdleSolveHandler m_Handler1 = new IdleSolveHandler();
            ExternalEvent m_ExEvent1 = ExternalEvent.Create(m_Handler1);
            m_ExEvent1.Raise();
        }

        public void OnDocumentSaving(object sender, DocumentSavingEventArgs e)
        {
            // The result of IsActionRunning is converted with Convert.ToBoolean; when it is true
            // the save is cancelled and the user is told why.
            if (Convert.ToBoolean(IsActionRunning()))
            {
                e.Cancel();
                TaskDialog.Show("Save Disabled", "Saving is disabled while running Scope Box Preview or Partial.");
            }
        }
        #endregion
    }
}
