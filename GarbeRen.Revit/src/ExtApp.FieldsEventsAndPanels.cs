/*
 * Holds the shared state of the Revit external application and handles the Revit events that keep
 * that state in step with the user's work. Public fields hold the open palettes, dialogs and
 * progress windows, and a null field means that window is not open; several handlers test these
 * fields to decide whether a batch run or an editing dialog is active. CheckWarnings and
 * DialogBoxShowing act only when QlmValid is true. When they act, they roll back, resolve or
 * delete failures and answer known task dialogs during batch work. Document events keep the
 * palettes' DocPath matched to the active document and rebind the updater trigger for 'Selected
 * Options List' instances. RegisterGarbeRenPanels creates each palette with its ExternalEvent and
 * registers it as a dockable pane, so it must be called at startup while Revit still accepts pane
 * registrations.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Media.Imaging;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.QLM;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Logging;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.EditLinkedProject.Services;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public partial class ExtApp : IExternalApplication
{
    private const string DimLines16Image = "GarbeRen.Revit.dim-lines-16.png";

    private const string DimLinesImage = "GarbeRen.Revit.dim-lines-16.png";

    /// <summary>
    /// Updater whose document triggers RefreshSolTableTrigger rebinds; while it is null, no trigger
    /// is bound.
    /// </summary>
    private SelectedOptionsListSizeUpdater _solTableSizeUpdater;

    public EditOptionsPanel EditOptionsPanel;

    public QuickSheetsPanel QuickSheetsPanel;

    public ServerPanel ServerPanel;

    public GarbeRen.Common.Models.Server Server;

    /// <summary>
    /// The window fields below are null while their window is closed; DialogBoxShowing, DocClosing
    /// and ViewActivated read them to tell which windows are open.
    /// </summary>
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

    public EditScopeBoxOpt EditScopeBoxOpt;

    public ReverseSolveInPlaceProgress ReverseSolveInPlaceProgress;

    public SolveInPlaceProgress SolveInPlaceProgress;

    public SolveInPlaceProgressPartial SolveInPlaceProgressPartial;

    public SolveProjectProgress SolveProjectProgress;

    public SolveMultipleProjectsProgress SolveMultipleProjectsProgress;

    public SolveOptionSetsProgress SolveOptionSetsProgress;

    public SolveMultiFamilyProgress SolveMultiFamilyProgress;

    public SelExtOpeningAutoDim SelExtOpeningAutoDim;

    public EditExtOpeningAutoDim EditExtOpeningAutoDim;

    public EditIntAutoDimLine EditIntAutoDimLine;

    public SelIntAutoDimWallOverride SelIntAutoDimWallOverride;

    public EditIntAutoDimWallOverride EditIntAutoDimWallOverride;

    public Views.ViewSectionMarker ViewSectionMarker;

    public Views.ServerMonitor ServerMonitor;

    public EditDetailBubble EditDetailBubble;

    public ReplaceViewDrafting ReplaceViewDrafting;

    public ReviewDetailAssociations ReviewDetailAssociations;

    public Views.DetailBrowser DetailBrowser;

    public SolveInPlacePartialView SolveInPlacePartialView;

    /// <summary>
    /// When true, CheckWarnings deletes warnings and resolves failures that offer a resolution;
    /// RollBackFailures takes precedence over it.
    /// </summary>
    public bool IgnoreWarnings = false;

    /// <summary>
    /// Read by CheckWarnings only when neither RollBackFailures nor IgnoreWarnings applies; it then
    /// deletes warnings that have no resolution and leaves the rest to Revit.
    /// </summary>
    public bool IgnoreWarningsWithoutResolutions = false;

    /// <summary>
    /// When true, any transaction that reports failures is rolled back and its failures are
    /// cleared.
    /// </summary>
    public bool RollBackFailures = false;

    /// <summary>
    /// When set, CheckWarnings copies every failure message of each processed transaction into its
    /// RevitFailureMessages list.
    /// </summary>
    public SolveLog sl;

    public LicenseValidator lv = null;

    public string QlmSettingsFileName = "GarbeRen for Revit 1.0.lw.xml";

    public string QlmSettingsFilePath = "";

    public string ReleaseNotesURL = "https://help.example/garberen/release-notes/";

    public List<string> TempJobFolders = new List<string>();

    /// <summary>
    /// While false, the warning and dialog handlers do nothing, and ViewActivated hides the
    /// palettes.
    /// </summary>
    public bool QlmValid = false;

    public bool RdoConverterLicensed = false;

    /// <summary>
    /// One-shot flag: the next 'TaskDialog_Mirror_Project' dialog is answered with 1001 instead of
    /// 1002, and the flag is then reset to false.
    /// </summary>
    public bool IsRotatedPlanForMirror = false;

    /// <summary>
    /// While true, ExecuteIdleSolve raises no idle solve.
    /// </summary>
    public bool IsPostCommandMirrorRunning = false;

    public IOptionSetFile optionSetFileDao;

    internal static ExtApp thisApp = null;

    /// <summary>
    /// Resets the palette, dialog and progress fields to null, the three failure flags to false and
    /// lv to null.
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
    }

    /// <summary>
    /// Handles Revit's failure processing for a transaction. If sl is set, each failure message is
    /// first cloned into the solve log; a message that cannot be recorded is logged and skipped.
    /// After that, one policy applies, checked in this order: roll back, ignore and resolve, or
    /// delete unresolvable warnings.
    /// </summary>
    private void CheckWarnings(object sender, FailuresProcessingEventArgs e)
    {
        if (!QlmValid)
        {
            return;
        }

        FailuresAccessor failuresAccessor = e.GetFailuresAccessor();
        if (sl != null)
        {
            using IEnumerator<FailureMessageAccessor> enumerator = failuresAccessor.GetFailureMessages().GetEnumerator();
            while (enumerator.MoveNext())
            {
                FailureMessageAccessor current = enumerator.Current;
                try
                {
                    sl.RevitFailureMessages.Add(new FailureMessageModel(failuresAccessor.GetDocument(), current.CloneFailureMessage()));
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Logger.LogWarning(ex);
                    ProjectData.ClearProjectError();
                }
            }
        }

        // Rollback happens only when messages exist; with none, the transaction goes on normally.
        // SetClearAfterRollback(true) clears the failures once the rollback is done.
        if (RollBackFailures)
        {
            if (failuresAccessor.GetFailureMessages().Count <= 0)
            {
                return;
            }

            FailureHandlingOptions failureHandlingOptions = failuresAccessor.GetFailureHandlingOptions();
            failureHandlingOptions.SetClearAfterRollback(true);
            failuresAccessor.SetFailureHandlingOptions(failureHandlingOptions);
            failuresAccessor.DeleteAllWarnings();
            e.SetProcessingResult(FailureProcessingResult.ProceedWithRollBack);
        }
        else if (IgnoreWarnings || ServerPanel != null && ServerPanel.IsProcessing)
        {
            failuresAccessor.DeleteAllWarnings();
            // The list is read after the warnings are deleted. Each message in it that offers a
            // resolution is then resolved with its current resolution type.
            IList<FailureMessageAccessor> failureMessages = failuresAccessor.GetFailureMessages();
            int num = 0;
            using IEnumerator<FailureMessageAccessor> enumerator2 = failureMessages.GetEnumerator();
            while (enumerator2.MoveNext())
            {
                FailureMessageAccessor current2 = enumerator2.Current;
                if (!current2.HasResolutions()) continue;
                failuresAccessor.ResolveFailure(current2);
                checked
                {
                    num++;
                }
            }

            // A commit is requested only if something was resolved. For example, two failures of
            // which one has a resolution give num = 1 and ProceedWithCommit. With zero resolved,
            // the processing result is left unchanged.
            if (0 < num)
            {
                e.SetProcessingResult(FailureProcessingResult.ProceedWithCommit);
            }
        }
        else if (IgnoreWarningsWithoutResolutions)
        {
            // Only messages of Warning severity are examined. Matching ones are collected first
            // and deleted afterwards, so the enumerated collection is not changed during the loop.
            List<FailureMessageAccessor> list = new List<FailureMessageAccessor>();
            using (IEnumerator<FailureMessageAccessor> enumerator3 = failuresAccessor.GetFailureMessages(FailureSeverity.Warning).GetEnumerator())
            {
                while (enumerator3.MoveNext())
                {
                    FailureMessageAccessor current3 = enumerator3.Current;
                    if (!current3.HasResolutions())
                    {
                        list.Add(current3);
                    }
                }
            }

            foreach (FailureMessageAccessor item in list)
            {
                failuresAccessor.DeleteWarning(item);
            }
        }
    }

    /// <summary>
    /// Answers selected task dialogs automatically while batch work is detected: a solve progress
    /// window is open, the server palette is processing, or an edit-linked-project session is
    /// active. Other dialogs are left for the user. Every dialog is also left for the user when
    /// QlmValid is false or none of those conditions holds.
    /// </summary>
    private void DialogBoxShowing(object Sender, DialogBoxShowingEventArgs e)
    {
        if (!QlmValid)
        {
            return;
        }

        bool flag = ((SolveProjectProgress != null || SolveInPlaceProgress != null || SolveMultipleProjectsProgress != null || SolveOptionSetsProgress != null || SolveMultiFamilyProgress != null || (ServerPanel != null && ServerPanel.IsProcessing)) || EditLinkedProjectSession.HasActiveSession());
        TaskDialogShowingEventArgs taskDialogArgs = e as TaskDialogShowingEventArgs;
        if (taskDialogArgs != null && flag)
        {
            // Dialog ids are compared case-sensitively; the unresolved-references and shaded-view
            // printing dialogs both receive result 1002.
            if (Operators.CompareString(taskDialogArgs.DialogId, "TaskDialog_Unresolved_References", TextCompare: false) == 0)
            {
                taskDialogArgs.OverrideResult(1002);
            }
            else if (Operators.CompareString(taskDialogArgs.DialogId, "TaskDialog_Printing_Setting_Changed_For_Shaded_Views", TextCompare: false) == 0)
            {
                taskDialogArgs.OverrideResult(1002);
            }
            else if (Operators.CompareString(taskDialogArgs.DialogId, "TaskDialog_Mirror_Project", TextCompare: false) == 0)
            {
                // The mirror dialog gets 1001 once after IsRotatedPlanForMirror is set, and 1002
                // otherwise. Clearing the flag here makes any later mirror dialog fall back to
                // 1002.
                if (IsRotatedPlanForMirror)
                {
                    taskDialogArgs.OverrideResult(1001);
                    IsRotatedPlanForMirror = false;
                }
                else
                {
                    taskDialogArgs.OverrideResult(1002);
                }
            }
        }
    }

    /// <summary>
    /// Copies the saved document's PathName into both palettes so they refer to the file as saved.
    /// </summary>
    private void DocSaved(object Sender, DocumentSavedEventArgs e)
    {
        EditOptionsPanel.DocPath = e.Document.PathName;
        QuickSheetsPanel.DocPath = e.Document.PathName;
    }

    /// <summary>
    /// Same as DocSaved, but for Save As, where the path becomes the new file's path.
    /// </summary>
    private void DocSavedAs(object Sender, DocumentSavedAsEventArgs e)
    {
        EditOptionsPanel.DocPath = e.Document.PathName;
        QuickSheetsPanel.DocPath = e.Document.PathName;
    }

    /// <summary>
    /// Sender is the Revit Application, which is wrapped in a UIApplication to count the open
    /// documents; when none remain, the server is stopped. The restore-model bar is hidden and
    /// GarbeRenAvailable.IsSIP is cleared on each close. Errors are logged, not thrown.
    /// </summary>
    private void DocClosed(object Sender, DocumentClosedEventArgs e)
    {
        try
        {
            UIApplication uiApplication = new UIApplication((Autodesk.Revit.ApplicationServices.Application)Sender);
            if (uiApplication.Application.Documents.Size < 1 && ServerPanel != null)
            {
                ServerPanel.StopServer();
            }

            ShowRestoreModelBarCommand showRestoreModelBarCommand = new ShowRestoreModelBarCommand();
            showRestoreModelBarCommand.HideOptBar();
            GarbeRenAvailable.IsSIP = false;
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Logger.LogWarning(ex);
            ProjectData.ClearProjectError();
        }
    }

    /// <summary>
    /// Cancels the close while the detail browser or the detail-associations window is open, and
    /// tells the user to close them first.
    /// </summary>
    private void DocClosing(object Sender, DocumentClosingEventArgs e)
    {
        try
        {
            if (DetailBrowser != null || ReviewDetailAssociations != null)
            {
                e.Cancel();
                MessageBox.Show("Before closing the active project, please ensure that all Detail Management commands are properly closed to avoid data loss and inconsistencies.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Logger.LogWarning(ex);
            ProjectData.ClearProjectError();
        }
    }

    /// <summary>
    /// Rebinds the Selected Options List updater trigger for the document just opened; failures are
    /// only logged.
    /// </summary>
    private void DocOpened(object sender, DocumentOpenedEventArgs e)
    {
        Logger.LogDebug($"{"ExtApp"}.{"DocOpened"}");
        try
        {
            RefreshSolTableTrigger(e.Document);
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Logger.LogWarning(ex);
            ProjectData.ClearProjectError();
        }
    }

    /// <summary>
    /// Binds the updater so it fires when an instance of a 'Selected Options List' family type is
    /// added to doc. Existing triggers for doc are removed first, so repeated calls do not stack
    /// triggers, and a document without such types ends up with none. A family document, a null doc
    /// or a missing updater returns with nothing changed.
    /// </summary>
    internal void RefreshSolTableTrigger(Document doc)
    {
        Logger.LogDebug($"{"ExtApp"}.{"RefreshSolTableTrigger"}");
        if (_solTableSizeUpdater == null || doc == null || doc.IsFamilyDocument)
        {
            return;
        }

        try
        {
            UpdaterId updaterId = _solTableSizeUpdater.GetUpdaterId();
            UpdaterRegistry.RemoveDocumentTriggers(updaterId, doc);
            // The family name must match exactly, case included.
            List<ElementId> list = Enumerable.Where(Enumerable.Cast<FamilySymbol>(new FilteredElementCollector(doc).OfClass(typeof(FamilySymbol))), (FamilySymbol fs) => fs.Family != null && Operators.CompareString(fs.Family.Name, "Selected Options List", false) == 0).Select((FamilySymbol fs) => fs.Id).ToList();
            if (list.Count == 0)
            {
                return;
            }

            ElementFilter filter;
            // A single type uses one FamilyInstanceFilter. For example, three types yield three
            // filters joined in a LogicalOrFilter, so an instance of any of them fires the
            // trigger.
            if (list.Count == 1)
            {
                filter = new FamilyInstanceFilter(doc, list[0]);
            }
            else
            {
                List<ElementFilter> list2 = new List<ElementFilter>();
                foreach (ElementId item in list)
                {
                    list2.Add(new FamilyInstanceFilter(doc, item));
                }

                filter = new LogicalOrFilter(list2);
            }

            UpdaterRegistry.AddTrigger(updaterId, doc, filter, Element.GetChangeTypeElementAddition());
            Logger.LogInfo($"{"SelectedOptionsListSizeUpdater"}: bound exact trigger for {list.Count} symbol(s) in '{doc.Title}'");
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Logger.LogWarning(ex);
            ProjectData.ClearProjectError();
        }
    }

    /// <summary>
    /// Runs on every view switch. The palettes are hidden while QlmValid is false, but the
    /// remaining steps still run. Each palette's DocPath is replaced only when it differs, compared
    /// case-sensitively.
    /// </summary>
    private void ViewActivated(object sender, ViewActivatedEventArgs e)
    {
        UIApplication uiApplication = (UIApplication)sender;
        if (!QlmValid)
        {
            HideGarbeRenPanels(uiApplication);
        }

        string pathName = e.CurrentActiveView.Document.PathName;
        if (Operators.CompareString(EditOptionsPanel.DocPath, pathName, TextCompare: false) != 0)
        {
            EditOptionsPanel.DocPath = pathName;
        }

        if (Operators.CompareString(QuickSheetsPanel.DocPath, pathName, TextCompare: false) != 0)
        {
            QuickSheetsPanel.DocPath = pathName;
        }

        // The section marker window is closed when the new view belongs to another document; the
        // paths are lowercased before comparing, so case is ignored.
        if (ViewSectionMarker != null && Operators.CompareString(ViewSectionMarker.doc.PathName.ToLower(), pathName.ToLower(), TextCompare: false) != 0)
        {
            ViewSectionMarker.Close();
        }

        // Each open dialog below is enabled only while the view it holds as ActiveView is active,
        // and disabled in any other view.
        if (SelTransformOpt != null)
        {
            if (SelTransformOpt.ActiveView.Id == e.CurrentActiveView.Id)
            {
                SelTransformOpt.IsEnabled = true;
            }
            else
            {
                SelTransformOpt.IsEnabled = false;
            }
        }

        if (EditTransformOpt != null)
        {
            if (EditTransformOpt.ActiveView.Id == e.CurrentActiveView.Id)
            {
                EditTransformOpt.IsEnabled = true;
            }
            else
            {
                EditTransformOpt.IsEnabled = false;
            }
        }

        if (CopyDialog != null)
        {
            if (CopyDialog.ActiveView.Id == e.CurrentActiveView.Id)
            {
                CopyDialog.IsEnabled = true;
            }
            else
            {
                CopyDialog.IsEnabled = false;
            }
        }

        if (EditPropertyOpt != null)
        {
            // The property editor also stays enabled in any view when the element it edits is the
            // project information or a view.
            if (EditPropertyOpt.ActiveView.Id == e.CurrentActiveView.Id || EditPropertyOpt.EditOpt.Elem is ProjectInfo || EditPropertyOpt.EditOpt.Elem is View)
            {
                EditPropertyOpt.IsEnabled = true;
            }
            else
            {
                EditPropertyOpt.IsEnabled = false;
            }
        }

        if (EditScopeBoxOpt != null)
        {
            if (EditScopeBoxOpt.ActiveView.Id == e.CurrentActiveView.Id)
            {
                EditScopeBoxOpt.IsEnabled = true;
            }
            else
            {
                EditScopeBoxOpt.IsEnabled = false;
            }
        }
    }

    /// <summary>
    /// Stops the server when the server pane is hidden. The pane Guid is wrapped in braces and
    /// lowercased so it matches the lowercased ServerPaletteId text.
    /// </summary>
    private void DockPaneVisChange(object sender, DockableFrameVisibilityChangedEventArgs e)
    {
        if (!e.DockableFrameShown && Operators.CompareString("{" + e.PaneId.Guid.ToString().ToLower() + "}", GarbeRenDefaults.ServerPaletteId.ToLower(), TextCompare: false) == 0)
        {
            ServerPanel.StopServer();
        }
    }

    /// <summary>
    /// Builds a WPF bitmap from a GDI bitmap handle, with no palette handle and the whole source
    /// area.
    /// </summary>
    private BitmapSource GetImage(nint bm)
    {
        return System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(bm, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());
    }

    /// <summary>
    /// Loads an image resource from this assembly by its full manifest name. Any failure, including
    /// a missing resource, returns null.
    /// </summary>
    private static BitmapSource GetEmbeddedImage(string name)
    {
        try
        {
            Assembly executingAssembly = Assembly.GetExecutingAssembly();
            Stream stream = executingAssembly.GetManifestResourceStream(name);
            return BitmapFrame.Create(stream);
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            BitmapSource result = null;
            ProjectData.ClearProjectError();
            return result;
        }
    }

    /// <summary>
    /// Creates each palette with a handler and an ExternalEvent, through which the palette can
    /// later run Revit API work, then registers the palette as a dockable pane under its fixed
    /// Guid. Each step has its own try block, so one failure does not stop the others. The server
    /// palette is created only when LicenseTools.IsServer(lv) is true.
    /// </summary>
    public void RegisterGarbeRenPanels(UIControlledApplication uiapp)
    {
        bool AutoStartRemote;
        try
        {
            EditOptionsPanel = new EditOptionsPanel();
            EditOptionPanelHandler editOptionPanelHandler = new EditOptionPanelHandler();
            ExternalEvent editOptionPanelEvent = ExternalEvent.Create(editOptionPanelHandler);
            EditOptionsPanel.m_Handler = editOptionPanelHandler;
            EditOptionsPanel.m_ExEvent = editOptionPanelEvent;
            DockablePaneId editOptionPanelId = new DockablePaneId(new Guid(GarbeRenDefaults.EditOptionsPaletteId));
            uiapp.RegisterDockablePane(editOptionPanelId, "Options Palette", EditOptionsPanel);
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Logger.LogWarning(ex);
            ProjectData.ClearProjectError();
        }

        try
        {
            QuickSheetsPanel = new QuickSheetsPanel();
            QuickSheetsHandler quickSheetsHandler = new QuickSheetsHandler();
            ExternalEvent quickSheetsEvent = ExternalEvent.Create(quickSheetsHandler);
            QuickSheetsPanel.m_Handler = quickSheetsHandler;
            QuickSheetsPanel.m_ExEvent = quickSheetsEvent;
            DockablePaneId quickSheetsPanelId = new DockablePaneId(new Guid(GarbeRenDefaults.QuickSheetsPaletteId));
            uiapp.RegisterDockablePane(quickSheetsPanelId, "Quick Sheets", QuickSheetsPanel);
        }
        catch (Exception ex3)
        {
            ProjectData.SetProjectError(ex3);
            Logger.LogWarning(ex3);
            ProjectData.ClearProjectError();
        }

        bool result;
        // A missing or unparsable setting leaves AutoStartRemote false.
        bool.TryParse(SettingTools.GetAppSetting("AutoStartRemote"), out result);
        AutoStartRemote = result;
        try
        {
            if (LicenseTools.IsServer(lv))
            {
                ServerPanel = new ServerPanel();
                ServerPanelHandler serverPanelHandler = new ServerPanelHandler();
                ExternalEvent exEvent = ExternalEvent.Create(serverPanelHandler);
                ServerPanel.m_Handler = serverPanelHandler;
                ServerPanel.m_ExEvent = exEvent;
                // The server starts only when AutoStartRemote is true and the dispatch queue
                // folder exists, and it starts before its pane is registered.
                if (AutoStartRemote && Directory.Exists(SettingTools.GetAppSetting("DispatchQueueFolder")))
                {
                    ServerPanel.StartServerCommand.Execute(null);
                }

                DockablePaneId dockablePaneId = new DockablePaneId(new Guid(GarbeRenDefaults.ServerPaletteId));
                uiapp.RegisterDockablePane(dockablePaneId, "GarbeRen Remote", ServerPanel);
            }
        }
        catch (Exception ex4)
        {
            ProjectData.SetProjectError(ex4);
            Exception ex2 = ex4;
            Logger.LogWarning(ex2);
            ProjectData.ClearProjectError();
        }

        try
        {
            // When AutoSignInACC is true and the configured executable exists, it is started
            // elevated with the shell and awaited. If OAuthHandler still has no user afterwards,
            // the token fields from the saved settings become the current token and the user
            // profile is set from its access token.
            bool.TryParse(SettingTools.GetAppSetting("AutoSignInACC"), out var AutoSignIn);
            if (AutoSignIn)
            {
                string AccAutoLogInExecutableLocation = SettingTools.GetAppSetting("ACCAutoLoginExecutableLocation");
                if (File.Exists(AccAutoLogInExecutableLocation))
                {
                    Process process = new Process();
                    process.StartInfo.FileName = AccAutoLogInExecutableLocation;
                    process.StartInfo.Verb = "runas";
                    process.StartInfo.Arguments = "AutoLoginFromRevit";
                    process.StartInfo.UseShellExecute = true;
                    process.StartInfo.WorkingDirectory = "";
                    process.Start();
                    process.WaitForExit();
                    OAuthHandler oAuthHandler = new OAuthHandler(null, null);
                    if (OAuthHandler.User == null)
                    {
                        global::GarbeRen.Revit.Models.ACCSettings quickResponse = new global::GarbeRen.Revit.Models.ACCSettings();
                        quickResponse = quickResponse.LoadSettings();
                        global::GarbeRen.Revit.AutoDesk_Platform_Services.Models.TokenResponseModel tokenResponse = new global::GarbeRen.Revit.AutoDesk_Platform_Services.Models.TokenResponseModel();
                        tokenResponse.AccessToken = quickResponse.AccessToken;
                        tokenResponse.RefreshToken = quickResponse.RefreshToken;
                        tokenResponse.ExpiresIn = quickResponse.ExpiresIn;
                        tokenResponse.TokenType = quickResponse.TokenType;
                        TokenHandler.CurrentToken = tokenResponse;
                        oAuthHandler.SetUserProfile(TokenHandler.CurrentToken.AccessToken);
                    }
                }
            }
        }
        catch (Exception ex5)
        {
            ProjectData.SetProjectError(ex5);
            Exception ex2 = ex5;
            // On failure in the sign-in step, AutoStartRemote chooses between
            // ServerTools.SendEmail and a logged warning.
            if (AutoStartRemote)
            {
                ServerTools.SendEmail();
            }
            else
            {
                Logger.LogWarning(ex2);
            }

            ProjectData.ClearProjectError();
        }
    }

    /// <summary>
    /// Hides the three panes one at a time, each in its own try block, so a failure on one pane is
    /// logged and the others are still hidden.
    /// </summary>
    public void HideGarbeRenPanels(UIApplication uiapp)
    {
        try
        {
            DockablePaneId editOptionsPaneId = new DockablePaneId(new Guid(GarbeRenDefaults.EditOptionsPaletteId));
            DockablePane dockablePane = uiapp.GetDockablePane(editOptionsPaneId);
            dockablePane.Hide();
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Logger.LogWarning(ex);
            ProjectData.ClearProjectError();
        }

        try
        {
            DockablePaneId quickSheetsPaneId = new DockablePaneId(new Guid(GarbeRenDefaults.QuickSheetsPaletteId));
            DockablePane dockablePane2 = uiapp.GetDockablePane(quickSheetsPaneId);
            dockablePane2.Hide();
        }
        catch (Exception ex3)
        {
            ProjectData.SetProjectError(ex3);
            Logger.LogWarning(ex3);
            ProjectData.ClearProjectError();
        }

        try
        {
            DockablePaneId serverPaneId = new DockablePaneId(new Guid(GarbeRenDefaults.ServerPaletteId));
            DockablePane dockablePane3 = uiapp.GetDockablePane(serverPaneId);
            dockablePane3.Hide();
        }
        catch (Exception ex4)
        {
            ProjectData.SetProjectError(ex4);
            Logger.LogWarning(ex4);
            ProjectData.ClearProjectError();
        }
    }

    /// <summary>
    /// Each call creates a new IdleSolveHandler and ExternalEvent and raises it, so Revit runs the
    /// handler later, when it can. Nothing is raised while IsPostCommandMirrorRunning is true.
    /// </summary>
    public void ExecuteIdleSolve()
    {
        if (!IsPostCommandMirrorRunning)
        {
            IdleSolveHandler idleSolveHandler = new IdleSolveHandler();
            ExternalEvent externalEvent = ExternalEvent.Create(idleSolveHandler);
            externalEvent.Raise();
        }
    }

    /// <summary>
    /// Cancels the save and tells the user why whenever IsActionRunning's result converts to true.
    /// </summary>
    public void OnDocumentSaving(object sender, DocumentSavingEventArgs e)
    {
        if (Conversions.ToBoolean(IsActionRunning()))
        {
            e.Cancel();
            TaskDialog.Show("Save Disabled", "Saving is disabled while running Scope Box Preview or Partial.");
        }
    }
}
