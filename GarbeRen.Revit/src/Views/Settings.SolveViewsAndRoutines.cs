/*
 * Backs the Settings window's solve-view, solve-routine, lot job sheet set, project-detail and
 * sign-in controls. Grid selections and command bindings open editor dialogs on copies of the
 * selected items. When the user confirms, the result is written through SettingTools, either into
 * the Revit document or into the file named by lspecFile. A matching Refresh method then reloads
 * the bound collections. Most handlers catch every exception, log it, usually show an error
 * dialog, and finally call ProjectData.ClearProjectError so the Visual Basic runtime's error state
 * is reset.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Xml;
using System.Xml.Linq;


namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for Settings.xaml
    /// </summary>
    public partial class Settings : Window
    {
        /// <summary>
        /// Deletes the lot job sheet set selected in the grid. It rebuilds the row as a
        /// LotJobSheetSet, passes it in a one-item list to DeleteLotJobSheetSets, then saves the
        /// list and reloads the grid. Any exception, including one from having no row selected,
        /// ends in the catch block.
        /// </summary>
        private void DeleteLotJobSheetSet()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(DeleteLotJobSheetSet)}");
            try
            {
                var row = dgLotJobSheetSets.SelectedItem;


                LotJobSheetSet Opt = new LotJobSheetSet();

                // The row is read by late binding on property names, so it may be any object that
                // exposes IsChecked, Rule, ViewSheetSet and ExportPDFSettingsModel. A missing
                // property fails at run time and falls into the catch.
                Opt.IsChecked = Conversions.ToBoolean(NewLateBinding.LateGet(row, null, "IsChecked", new object[] { }, null, null, null));
                Opt.Rule = Conversions.ToString(NewLateBinding.LateGet(row, null, "Rule", new object[] { }, null, null, null));
                Opt.ViewSheetSet = (ViewSheetSet)NewLateBinding.LateGet(row, null, "ViewSheetSet", new object[] { }, null, null, null);
                Opt.ExportPDFSettingsModel = (ExportPDFSettingsModel)NewLateBinding.LateGet(row, null, "ExportPDFSettingsModel", new object[] { }, null, null, null);

                List<LotJobSheetSet> Opts = new List<LotJobSheetSet>();

                Opts.Add(Opt);

                SettingTools.DeleteLotJobSheetSets(doc, Opts);
                // After this Remove the list is empty, so SaveLotJobSheetSets is called with zero
                // items.
                Opts.Remove(Opt);

                SettingTools.SaveLotJobSheetSets(doc, Opts);

                // An empty string is passed to RefreshLotJobSheetSets.
                RefreshLotJobSheetSets("");
            }

            catch (Exception ex)
            {
                var ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("deleting lot job sheet set");
                Logger.LogError("DeleteLotJobSheetSet", ex2);
                ProjectData.ClearProjectError();
            }
        }


        /// <summary>
        /// Opens the editor only when the double-clicked grid's selection is a RevitSolveRoutine;
        /// any other selected object is ignored. Failures here are logged as warnings only, with no
        /// error dialog.
        /// </summary>
        private void SolveRoutines_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(SolveRoutines_MouseDoubleClick)}");
            try
            {
                var row = ((DataGrid)sender).SelectedItem;


                if (row is RevitSolveRoutine)
                    EditSolveRoutine((RevitSolveRoutine)row);
            }
            catch (Exception ex)
            {
                var ex2 = ex;
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }
        }


        /// <summary>
        /// Edits a solve routine through the EditSolveRoutine dialog. The dialog works on a
        /// field-by-field copy, so cancelling leaves sr and the grid unchanged. On OK the copy is
        /// written back to lspecFile and the routines are reloaded.
        /// </summary>
        private void EditSolveRoutine(RevitSolveRoutine sr)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(EditSolveRoutine)}");
            try
            {
                var dlg = new EditSolveRoutine(doc);

                dlg.lspecFile = lspecFile;

                dlg.OriginalSolveRoutine = sr;

                var tmpSR = new RevitSolveRoutine(sr.SortOrder, sr.SolvePhase, sr.RoutineType, sr.RoutinePath, sr.Rule, sr.IsEnabled, sr.GUID);
                // IsRelativePath is not a constructor argument, so it is copied separately;
                // without this line the copy would start with the type's default for that flag.
                tmpSR.IsRelativePath = sr.IsRelativePath;

                dlg.tmpSolveRoutine = tmpSR;

                if (dlg.ShowDialog() == true)
                {
                    // The original routine's GUID is passed alongside the edited copy, whatever
                    // the dialog did to tmpSolveRoutine.
                    SettingTools.EditSolveRoutine(dlg.lspecFile, dlg.tmpSolveRoutine, sr.GUID);
                    RefreshSolveRoutines();
                }
            }
            catch (Exception ex)
            {
                var ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing solve routine");
                Logger.LogError("EditSolveRoutine", ex2);
                ProjectData.ClearProjectError();
            }
        }

        // Close settings dialog, accept
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(Ok_Click)}");
            DialogResult = true;
            Close();
        }

        // Close settings dialog, cancel
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(Cancel_Click)}");
            // DialogResult is left unset, so a ShowDialog caller gets false.
            Close();
        }


        /// <summary>
        /// Saves the primary solve view and the solve view groups into the document. When
        /// ShowErrors is true, RollBackFailures is set and a fresh SolveLog collects Revit failure
        /// messages during the save. Those messages are shown afterwards in a FailureMessageLog
        /// dialog. Exceptions are not caught here; they reach the caller after the finally block
        /// has run.
        /// </summary>
        public void SaveViewSettings(bool ShowErrors)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(SaveViewSettings)}");

            if (ShowErrors)
            {
                ExtApp.thisApp.RollBackFailures = true;
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
            }

            try
            {
            using (var trans = new TransactionGroup(doc, "Save View Settings"))
            {
                trans.Start();

                // With no primary view chosen, null is saved, which clears the stored element id
                // setting.
                if (PrimarySolveView == null)
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema(), null);

                else
                {
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema(), PrimarySolveView.View.Id);
                }

                SettingTools.SaveViewGroups(doc, ViewGroupType.SolveViews, SolveViewGroups.ToList());

                // Assimilate merges every transaction committed inside the group into one undo
                // entry. If an exception skips this line, the group is disposed while still
                // started.
                trans.Assimilate();
            }
            }
            finally
            {

            if (ShowErrors)
            {
                ExtApp.thisApp.RollBackFailures = false;
                if (ExtApp.thisApp.sl.RevitFailureMessages.Count > 0)
                {
                    // Duplicates are removed before the dialog is built from
                    // sl.RevitFailureMessages.
                    ProjectTools.RemoveDuplicateFailureMessages();
                    var dlg = new FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages);
                    dlg.ShowDialog();
                }
                // The flag and log are dropped here even if the save above throws.
                ExtApp.thisApp.sl = null;
            }
            }
        }


        /// <summary>
        /// Reloads the solve view groups, the solve view list and the primary solve view from the
        /// lspec XML and the document. File, IO, access and XML errors go to HandleXmlFileError as
        /// a read error. Anything else is logged as a warning, with only its message, and shown in
        /// an error dialog.
        /// </summary>
        public void RefreshViewSettings()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(RefreshViewSettings)}");
            try
            {
                var lspecXML = GarbeRenXml.garbeRenXmlService.GetXdoc(lspecFile);

                // Set all the solve view lists
                var slvews = SettingTools.GetSolveViews(doc, true);
                // The original and working collections each come from their own GetViewGroups call
                // over the same XML and views, so replacing or reordering SolveViewGroups does not
                // affect OriginalSolveViewGroups.
                OriginalSolveViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(lspecXML, doc, ViewGroupType.SolveViews, slvews));
                SolveViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(lspecXML, doc, ViewGroupType.SolveViews, slvews));

                // Get primary solve view
                SolveViews = new ObservableCollection<ViewModel>(SettingTools.GetSolveViews(doc, false));
                // Reads the element id stored under the primary solve view schema and resolves it
                // to an element in this document.
                Element el = doc.GetElement(SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema()));

                // CompareString with textCompare false is an ordinal, case-sensitive comparison of
                // UniqueIds.
                IEnumerable<ViewModel> result = SolveViews.Where(object0 => Operators.CompareString(object0.View.UniqueId, el.UniqueId, false) == 0);

                // Primary Solve Views is set
                if (result.Count() > 0)
                    PrimarySolveView = result.ElementAtOrDefault(0);
            }
            catch (System.IO.FileNotFoundException ex1)
            {
                Logger.HandleXmlFileError(lspecFile, "read", ex1);
                ProjectData.ClearProjectError();
            }
            catch (System.IO.IOException ex2)
            {
                Logger.HandleXmlFileError(lspecFile, "read", ex2);
                ProjectData.ClearProjectError();
            }
            catch (System.UnauthorizedAccessException ex3)
            {
                Logger.HandleXmlFileError(lspecFile, "read", ex3);
                ProjectData.ClearProjectError();
            }
            catch (XmlException ex4)
            {
                Logger.HandleXmlFileError(lspecFile, "read", ex4);
                ProjectData.ClearProjectError();
            }
            catch (Exception ex5)
            {
                Logger.LogWarning($"Unexpected error in {nameof(Settings)}.{nameof(RefreshViewSettings)}: {ex5.Message}");
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading view settings");
                ProjectData.ClearProjectError();
            }
        }


        private void CheckAllProjectDetails_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(CheckAllProjectDetails_Click)}");
            CheckAllProjectDetails(true);
        }

        private void UncheckAllProjectDetails_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(UncheckAllProjectDetails_Click)}");
            CheckAllProjectDetails(false);
        }

        /// <summary>
        /// Sets IsChecked to chk on every entry of every category in ProjectDetails; empty
        /// categories are simply skipped.
        /// </summary>
        private void CheckAllProjectDetails(bool chk)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(CheckAllProjectDetails)}");
            foreach (ProjectDetailsCategory pdc in ProjectDetails)
            {
                foreach (ProjectDetailsEntry de in pdc.Entries)
                {
                    de.IsChecked = chk;
                }
            }
        }


        /// <summary>
        /// Edits the double-clicked lot job sheet set. Rule, ViewSheetSet and the PDF settings
        /// model are copied into tmpOpt for the dialog. Unlike most handlers in this class, it has
        /// no try/catch.
        /// </summary>
        private void dgLotJobSheetSets_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(dgLotJobSheetSets_MouseDoubleClick)}");
            if (dgLotJobSheetSets.SelectedItem != null)
            {
                var dlg = new EditLotJobSheetSet(doc);

                // The dialog's file comes from GarbeRenDefaults.GetGarbeRenXML(doc), not from this
                // window's lspecFile field.
                dlg.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                dlg.OriginalOpt = (LotJobSheetSet)dgLotJobSheetSets.SelectedItem;
                var tmpOpt = new LotJobSheetSet();

                tmpOpt.Rule = dlg.OriginalOpt.Rule;
                tmpOpt.ViewSheetSet = dlg.OriginalOpt.ViewSheetSet;
                tmpOpt.ExportPDFSettingsModel = dlg.OriginalOpt.ExportPDFSettingsModel;

                dlg.EditOpt = tmpOpt;

                // With no PDF settings on the original, the first entry of the dialog's list is
                // preselected. Otherwise the entry with the same GUID is picked; if none matches,
                // EditOpt keeps the original's model object.
                if (dlg.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings == null)
                    dlg.EditOpt.ExportPDFSettingsModel = dlg.ExportPDFSettingsList[0];

                else
                {
                    IEnumerable<ExportPDFSettingsModel> result = dlg.ExportPDFSettingsList.Where(object0 => object0.ExportPDFSettings.GUID == dlg.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings.GUID);

                    if (result.Count() > 0)
                        dlg.EditOpt.ExportPDFSettingsModel = result.ElementAtOrDefault(0);
                }

                if (dlg.ShowDialog() == true)
                {
                    // On OK the dialog's edits are written back onto the grid's own object, which
                    // is also marked checked.
                    dlg.OriginalOpt.IsChecked = true;
                    dlg.OriginalOpt.ExportPDFSettingsModel = dlg.EditOpt.ExportPDFSettingsModel;
                    dlg.OriginalOpt.Rule = dlg.EditOpt.Rule;

                    List<LotJobSheetSet> Opts = new List<LotJobSheetSet>();

                    // The saved list holds tmpOpt, the dialog's working copy, not dlg.OriginalOpt.
                    Opts.Add(tmpOpt);

                    SettingTools.SaveLotJobSheetSets(doc, Opts);

                    RefreshLotJobSheetSets("");
                }
            }
        }

        /// <summary>
        /// Walks ItemsSource with an explicit enumerator and disposes it in finally when it is
        /// IDisposable, as a foreach loop would. Each item is cast to LotJobSheetSet, so any other
        /// item type throws InvalidCastException.
        /// </summary>
        private void dgLotJobSheetSets_Load(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(dgLotJobSheetSets_Load)}");

            IEnumerator e2 = default;
            try
            {
                e2 = dgLotJobSheetSets.ItemsSource.GetEnumerator();
                while (e2.MoveNext())
                {
                    LotJobSheetSet lotJobSheetSetX = (LotJobSheetSet)e2.Current;

                    if (lotJobSheetSetX.IsChecked)
                    {

                    }
                }
            }
            finally
            {
                if (e2 is IDisposable) (e2 as IDisposable).Dispose();
            }
        }

        private void SetAuthenticationButtonLabel()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(SetAuthenticationButtonLabel)}");
            AuthenticationButtonLabel = GetAuthenticationButtonLabel();
        }

        private void SetUserInformation()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(SetUserInformation)}");
            APSUserInformation = APSTools.GetUserInformation();
        }

        /// <summary>
        /// Returns "Login" while OAuthHandler has no user and "Logout" once one is set.
        /// </summary>
        private string GetAuthenticationButtonLabel()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(GetAuthenticationButtonLabel)}");
            return (AutoDesk_Platform_Services.OAuthHandler.User == null)
                    ? "Login"
                    : "Logout";
        }


        #region RelayCommands

        /// <summary>
        /// Each read of these command properties creates a new RelayCommand that wraps the matching
        /// Execute and CanExecute methods.
        /// </summary>
        public ICommand CreateDefaultPrimarySolveViewCommand => new RelayCommand(CreateDefaultPrimarySolveViewCommand_Execute, CreateDefaultPrimarySolveViewCommand_CanExecute);

        /// <summary>
        /// Allowed only while DefaultPrimarySolveViewExist is false; Execute sets it to true, which
        /// disables the command after one successful run.
        /// </summary>
        private bool CreateDefaultPrimarySolveViewCommand_CanExecute(object obj)
        {
            if (DefaultPrimarySolveViewExist)
                return false;

            return true;
        }
        /// <summary>
        /// Creates a plan view on the level nearest zero elevation inside its own transaction, then
        /// stores its id as the primary solve view. It also saves the current view groups, confirms
        /// with a message box and reloads the view settings.
        /// </summary>
        private void CreateDefaultPrimarySolveViewCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(CreateDefaultPrimarySolveViewCommand_Execute)}");
            try
            {
                ElementId eid = null;

                // Get level (closest to zero elevation is default)
                FilteredElementCollector fec = new FilteredElementCollector(doc);
                fec.OfClass(typeof(Level));
                Level baseLevel = null;

                // Keeps the level with the smallest absolute elevation, and the first one found on
                // a tie. For example, elevations -3, 0.5 and 2 select the 0.5 level. With no
                // levels in the document, baseLevel stays null.
                foreach (Level lev in fec)
                {
                    if (baseLevel == null)
                        baseLevel = lev;
                    else
                    {
                        if (Math.Abs(lev.Elevation) < Math.Abs(baseLevel.Elevation))
                            baseLevel = lev;
                    }
                }


                using (Transaction t = new Transaction(doc, "Create Primary Solve View"))
                {
                    t.Start();

                    ViewPlan primaryView = SolveViewHelper.CreateSolveViewPlan(doc, baseLevel);

                    t.Commit();
                    // The id is read after Commit, once the new view is part of the document.
                    eid = primaryView.Id;
                }

                // These two saves run after the transaction has been committed, outside it.
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema(), eid);
                SettingTools.SaveViewGroups(doc, ViewGroupType.SolveViews, SolveViewGroups.ToList());

                MessageBox.Show("Primary solve view *GarbeRen Solve* has been created.", "Primary Solve View Created", MessageBoxButton.OK, MessageBoxImage.Information);


                DefaultPrimarySolveViewExist = true;
                // The reload lets RefreshViewSettings find the new view by UniqueId and set
                // PrimarySolveView.
                RefreshViewSettings();
            }
            catch (Exception ex)
            {
                var ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("creating Primary Solve View");
                Logger.LogError("CreateDefaultPrimarySolveViewCommand_Execute", ex2);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// The command parameter is cast to ViewGroup, so binding any other parameter type throws
        /// on execute.
        /// </summary>
        public ICommand ViewGroupClickCommand => new RelayCommand(obj => ViewGroupClickCommand_Execute((ViewGroup)obj), ViewGroupClickCommand_CanExecute);

        private bool ViewGroupClickCommand_CanExecute(object obj)
        {
            return true;
        }

        private void ViewGroupClickCommand_Execute(ViewGroup vg)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(ViewGroupClickCommand_Execute)}");
            // Passes the group's current checked state and false to CheckAllViews.
            vg.CheckAllViews((bool)vg.IsChecked, false);
        }




        public ICommand AddSolveRoutineCommand => new RelayCommand(_ => AddSolveRoutine_Execute(), AddSolveRoutine_CanExecute);

        private bool AddSolveRoutine_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Opens the solve routine dialog with a new, blank RevitSolveRoutine and no original
        /// routine. On OK it adds the result to the dialog's lspecFile and reloads the routines.
        /// </summary>
        private void AddSolveRoutine_Execute()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(AddSolveRoutine_Execute)}");
            try
            {
                var dlg = new EditSolveRoutine(doc);

                dlg.lspecFile = lspecFile;
                dlg.OriginalSolveRoutine = null;

                var tmpSR = new RevitSolveRoutine();

                dlg.tmpSolveRoutine = tmpSR;

                if (dlg.ShowDialog() == true)
                {
                    SettingTools.AddSolveRoutine(dlg.lspecFile, dlg.tmpSolveRoutine);
                    RefreshSolveRoutines();
                }
            }
            catch (Exception ex)
            {
                var ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("adding solve routine");
                Logger.LogError("AddSolveRoutine_Execute", ex2);
                ProjectData.ClearProjectError();
            }
        }



        public ICommand EditSolveRoutineCommand => new RelayCommand(_ => EditSolveRoutine_Execute(), EditSolveRoutine_CanExecute);

        /// <summary>
        /// Editing needs exactly one selected routine; zero or several disables the command.
        /// </summary>
        private bool EditSolveRoutine_CanExecute(object obj)
        {
            if (dgSolveRoutines.SelectedItems.Count == 1)
                return true;

            return false;
        }

        private void EditSolveRoutine_Execute()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(EditSolveRoutine_Execute)}");
            EditSolveRoutine((RevitSolveRoutine)dgSolveRoutines.SelectedItem);
        }

        public ICommand DeleteSolveRoutineCommand => new RelayCommand(_ => DeleteSolveRoutine_Execute(), DeleteSolveRoutine_CanExecute);

        /// <summary>
        /// Delete, disable and enable all need at least one selected routine.
        /// </summary>
        private bool DeleteSolveRoutine_CanExecute(object obj)
        {
            if (dgSolveRoutines.SelectedItems.Count > 0)
                return true;

            return false;
        }

        /// <summary>
        /// After a Yes confirmation, each selected routine is deleted from lspecFile one by one,
        /// and the grid is refreshed only once, after the loop. An exception part-way through
        /// leaves the earlier deletions in place and skips the refresh.
        /// </summary>
        private void DeleteSolveRoutine_Execute()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(DeleteSolveRoutine_Execute)}");
            try
            {
                if (MessageBox.Show("Delete selected Solve Routine(s)?", "Delete?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    foreach (RevitSolveRoutine sr in dgSolveRoutines.SelectedItems)
                    {
                        SettingTools.DeleteSolveRoutine(lspecFile, sr);
                    }
                    RefreshSolveRoutines();
                }
            }
            catch (Exception ex)
            {
                var ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("deleting solve routine");
                Logger.LogError("DeleteSolveRoutine_Execute", ex2);
                ProjectData.ClearProjectError();
            }
        }

        public ICommand DisableSolveRoutineCommand => new RelayCommand(_ => DisableSolveRoutineCommand_Execute(), DisableSolveRoutineCommand_CanExecute);

        private bool DisableSolveRoutineCommand_CanExecute(object obj)
        {
            if (dgSolveRoutines.SelectedItems.Count > 0)
                return true;

            return false;
        }

        private void DisableSolveRoutineCommand_Execute()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(DisableSolveRoutineCommand_Execute)}");
            try
            {
                foreach (RevitSolveRoutine sr in dgSolveRoutines.SelectedItems)
                {
                    // The flag is changed on the grid's own object before it is written back under
                    // its own GUID. If a later save throws, the earlier routines stay saved and
                    // the refresh is skipped.
                    sr.IsEnabled = false;

                    SettingTools.EditSolveRoutine(lspecFile, sr, sr.GUID);
                }
                RefreshSolveRoutines();
            }
            catch (Exception ex)
            {
                var ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("disabling solve routinne");
                Logger.LogError("DisableSolveRoutineCommand_Execute", ex2);
                ProjectData.ClearProjectError();
            }
        }



        public ICommand EnableSolveRoutineCommand => new RelayCommand(_ => EnableSolveRoutineCommand_Execute(), EnableSolveRoutineCommand_CanExecute);

        private bool EnableSolveRoutineCommand_CanExecute(object obj)
        {
            if (dgSolveRoutines.SelectedItems.Count > 0)
                return true;

            return false;
        }

        private void EnableSolveRoutineCommand_Execute()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(EnableSolveRoutineCommand_Execute)}");
            try
            {
                foreach (RevitSolveRoutine sr in dgSolveRoutines.SelectedItems)
                {
                    // Mirrors the disable command: each selected routine is set enabled, saved
                    // under its GUID, and the list is refreshed once at the end.
                    sr.IsEnabled = true;

                    SettingTools.EditSolveRoutine(lspecFile, sr, sr.GUID);
                }

                RefreshSolveRoutines();
            }
            catch (Exception ex)
            {
                var ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("enabling solve routine");
                Logger.LogError("EnableSolveRoutineCommand_Execute", ex2);
                ProjectData.ClearProjectError();
            }
        }



        public ICommand AddProjectFileCommand => new RelayCommand(_ => AddProjectFile_Execute(), AddProjectFile_CanExecute);

        private bool AddProjectFile_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Opens the project file dialog with a new RevitProjectFile and no original. On OK it adds
        /// the file to the dialog's lspecFile and reloads the project file list.
        /// </summary>
        private void AddProjectFile_Execute()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(AddProjectFile_Execute)}");
            try
            {
                var dlg = new EditProjectFile();

                dlg.lspecFile = lspecFile;
                dlg.OriginalProjectFile = null;

                var tmpPF = new RevitProjectFile();

                dlg.tmpProjectFile = tmpPF;

                if (dlg.ShowDialog() == true)
                {
                    SettingTools.AddProjectFile(dlg.lspecFile, dlg.tmpProjectFile);
                    RefreshProjectFiles();
                }
            }
            catch (Exception ex)
            {
                var ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("adding project file");
                Logger.LogError("AddProjectFile_Execute", ex2);
                ProjectData.ClearProjectError();
            }
        }


        public ICommand EditProjectFileCommand => new RelayCommand(_ => EditProjectFile_Execute(), EditProjectFile_CanExecute);

        /// <summary>
        /// Editing a project file needs exactly one selected row in dgProjectFiles.
        /// </summary>
        private bool EditProjectFile_CanExecute(object obj)
        {
            if (dgProjectFiles.SelectedItems.Count == 1)
                return true;

            return false;
        }

        #endregion
    }
}
