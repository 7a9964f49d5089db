/*
 * Code-behind for the Settings window: it handles grid double-clicks, buttons and bound commands
 * for solve routines, lot job sheet sets, solve views and project details. Each edit follows the
 * same path. The code copies the selected item, shows a modal editor on the copy and writes the
 * result through SettingTools to the document or the lspecFile. It then calls a Refresh method to
 * rebuild the bound collections. The handlers share the window's doc, lspecFile and the bound
 * properties (SolveViewGroups, PrimarySolveView, DefaultPrimarySolveViewExist), so a refresh must
 * follow a write for the grids to show stored state. Most handlers log the exception and show an
 * error dialog instead of rethrowing.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.VisualBasic.CompilerServices;
using static GarbeRen.Revit.Models.Enums.ValueSet;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.Interfaces;
using System.Xml.Linq;
using Autodesk.Revit.Macros;
using GarbeRen.Revit.PipelineGateway;
using GarbeRen.Revit.ReferenceTree;
using System.Runtime.CompilerServices;
using System.Windows.Markup;

namespace GarbeRen.Revit.Views
{
    public partial class Settings : Window, IComponentConnector, IStyleConnector
    {

        /// <summary>
        /// Deletes the lot job sheet set selected in dgLotJobSheetSets. The selected row is read
        /// field by field and copied into a new LotJobSheetSet, which is then passed to
        /// SettingTools for deletion.
        /// </summary>
        private void DeleteLotJobSheetSet()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(DeleteLotJobSheetSet)}");
            try
            {
                object selectedItem = dgLotJobSheetSets.SelectedItem;
                LotJobSheetSet lotJobSheetSet = new LotJobSheetSet();
                // The fields are read through VB late binding, so this works with any bound row
                // object that exposes these property names, whatever its static type.
                lotJobSheetSet.IsChecked = Conversions.ToBoolean(NewLateBinding.LateGet(selectedItem, null, "IsChecked", new object[0], null, null, null));
                lotJobSheetSet.Rule = Conversions.ToString(NewLateBinding.LateGet(selectedItem, null, "Rule", new object[0], null, null, null));
                lotJobSheetSet.ViewSheetSet = (ViewSheetSet)NewLateBinding.LateGet(selectedItem, null, "ViewSheetSet", new object[0], null, null, null);
                lotJobSheetSet.ExportPDFSettingsModel = (ExportPDFSettingsModel)NewLateBinding.LateGet(selectedItem, null, "ExportPDFSettingsModel", new object[0], null, null, null);
                List<LotJobSheetSet> selectedLotJobSheetSets = new List<LotJobSheetSet>();
                selectedLotJobSheetSets.Add(lotJobSheetSet);
                SettingTools.DeleteLotJobSheetSets(doc, selectedLotJobSheetSets);  // delete selected row
                selectedLotJobSheetSets.Remove(lotJobSheetSet);
                SettingTools.SaveLotJobSheetSets(doc, selectedLotJobSheetSets);
                // Reloads the grid so that it shows what is now stored rather than the deleted
                // row.
                RefreshLotJobSheetSets("");
            }
            catch (Exception ex)
            {
                // SetProjectError and ClearProjectError keep the Visual Basic runtime error state
                // in step around the handled exception, while the log and dialog report it.
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("deleting lot job sheet set");
                Logger.LogError(nameof(DeleteLotJobSheetSet), ex2);
                ProjectData.ClearProjectError();
            }
        }
        /// <summary>
        /// Opens the solve routine editor when a row of the solve routines grid is double-clicked.
        /// The type test skips double-clicks where the selection is null or not a
        /// RevitSolveRoutine, such as an empty area of the grid.
        /// </summary>
        private void SolveRoutines_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(SolveRoutines_MouseDoubleClick)}");
            try
            {
                object selectedItem = ((DataGrid)sender).SelectedItem;
                if (selectedItem is RevitSolveRoutine)
                    EditSolveRoutine((RevitSolveRoutine)selectedItem);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                // Failures here are only logged as a warning. No dialog is shown, unlike the
                // command handlers.
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }
        }
        /// <summary>
        /// Shows the editor on a copy of the routine, so cancelling leaves the grid's object
        /// untouched. When the user confirms, the edited copy is written back under the original
        /// GUID.
        /// </summary>
        private void EditSolveRoutine(RevitSolveRoutine sr)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(EditSolveRoutine)}");
            try
            {
                Views.EditSolveRoutine editSolveRoutine = new Views.EditSolveRoutine(doc);
                editSolveRoutine.lspecFile = lspecFile;
                editSolveRoutine.OriginalSolveRoutine = sr;
                // The copy is built through the constructor, and IsRelativePath is set on the next
                // line because the constructor does not take it.
                RevitSolveRoutine tmpSolveRoutine = new RevitSolveRoutine(sr.SortOrder, sr.SolvePhase, sr.RoutineType, sr.RoutinePath, sr.Rule, sr.IsEnabled, sr.GUID);
                tmpSolveRoutine.IsRelativePath = sr.IsRelativePath;
                editSolveRoutine.tmpSolveRoutine = tmpSolveRoutine;

                // The cast compares the nullable result, so a dialog closed with false or with no
                // DialogResult skips the save.
                if ((bool?)editSolveRoutine.ShowDialog() == true)
                {
                    // Uses the lspecFile held by the editor after it closes, and sr.GUID selects
                    // which stored routine is replaced by the edited copy.
                    SettingTools.EditSolveRoutine(editSolveRoutine.lspecFile, (RevitSolveRoutine)editSolveRoutine.tmpSolveRoutine, sr.GUID);
                    RefreshSolveRoutines();
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing solve routine");
                Logger.LogError(nameof(EditSolveRoutine), ex2);
                ProjectData.ClearProjectError();
            }
        }

        // save button

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(Ok_Click)}");
            // Setting DialogResult to true makes ShowDialog return true for the caller that opened
            // this window.
            DialogResult = (bool?)true;
            Close();
        }
        // cancel button

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(Cancel_Click)}");
            // Closing without setting DialogResult makes a modal ShowDialog return false.
            Close();
        }

        /// <summary>
        /// Writes the primary solve view id and the solve view groups inside one TransactionGroup,
        /// so they appear as a single undo step. When ShowErrors is true, Revit failure messages
        /// are collected during the save and shown afterwards.
        /// </summary>
        public void SaveViewSettings(bool ShowErrors)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(SaveViewSettings)}");

            if (ShowErrors)
            {
                // This flag and the fresh SolveLog are set before any transaction starts, so that
                // messages raised during the save are gathered in ExtApp.thisApp.sl.
                ExtApp.thisApp.RollBackFailures = true;
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
            }

            try
            {
            using (TransactionGroup saveViewSettingsTransactionGroup = new TransactionGroup(doc, "Save View Settings"))
            {
                saveViewSettingsTransactionGroup.Start();

                // A null primary view is stored as a null id, which clears the setting rather than
                // leaving an old value.
                if (PrimarySolveView == null)
                {
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema(), null);
                }
                else
                {
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema(), PrimarySolveView.View.Id);  // save even if thisApp.sl = null
                }
                SettingTools.SaveViewGroups(doc, ViewGroupType.SolveViews, SolveViewGroups.ToList());

                // Assimilate merges the inner transactions into one. If an exception skips this
                // line, disposing the group rolls it back and the exception propagates after the
                // finally block.
                saveViewSettingsTransactionGroup.Assimilate();
            }
            }
            finally
            {

            // The finally block runs on success and on failure. It resets the flag, shows any
            // collected failures once the duplicates are removed, and clears the log.
            if (ShowErrors)
            {
                ExtApp.thisApp.RollBackFailures = false;
                if (ExtApp.thisApp.sl.RevitFailureMessages.Count > 0)
                {
                    ProjectTools.RemoveDuplicateFailureMessages();
                    FailureMessageLog failureMessageLog = new FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages);
                    failureMessageLog.ShowDialog();
                }
                ExtApp.thisApp.sl = null;
            }
            }
        }

        /// <summary>
        /// Reloads the solve views, the solve view groups and the primary solve view from the
        /// lspecFile and the document. Read and parse errors are handled here and not rethrown.
        /// </summary>
        public void RefreshViewSettings()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(RefreshViewSettings)}");

            try
            {
                XDocument xDoc = GarbeRenXml.garbeRenXmlService.GetXdoc(lspecFile);
                // Views are filtered once and the same list is used for both group collections, so
                // both are built from one snapshot.
                List<ViewModel> viewsFilteredByViewFilter = SettingTools.GetSolveViews(doc, showError: true);
                // view groups for current customer
                OriginalSolveViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xDoc, doc, ViewGroupType.SolveViews, viewsFilteredByViewFilter, null, showError: true));
                // A second GetViewGroups call fills the editable collection, so SolveViewGroups
                // and OriginalSolveViewGroups are separate lists.
                SolveViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xDoc, doc, ViewGroupType.SolveViews, viewsFilteredByViewFilter, null, showError: true));
                SolveViews = new ObservableCollection<ViewModel>(SettingTools.GetSolveViews(doc, showError: false));

                ElementId primarySolveViewId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema());   
                var refreshPSV = from vw in this.SolveViews
                                where vw.View.Id.Equals(primarySolveViewId)
                                select vw;
                // PrimarySolveView is changed only when a stored id matches a loaded view. If
                // there is no match, the previous value stays.
                if(refreshPSV.Count() > 0)
                    this.PrimarySolveView = refreshPSV.ElementAtOrDefault(0);
            }
            catch (System.IO.FileNotFoundException ex)
            {
                ProjectData.SetProjectError(ex);
                System.IO.FileNotFoundException ex2 = ex;
                Logger.HandleXmlFileError(lspecFile, "read", ex2);
                ProjectData.ClearProjectError();
            }
            catch (System.IO.IOException ex)
            {
                ProjectData.SetProjectError(ex);
                System.IO.IOException ex2 = ex;
                Logger.HandleXmlFileError(lspecFile, "read", ex2);
                ProjectData.ClearProjectError();
            }
            catch (UnauthorizedAccessException ex)
            {
                ProjectData.SetProjectError(ex);
                UnauthorizedAccessException ex2 = ex;
                Logger.HandleXmlFileError(lspecFile, "read", ex2);
                ProjectData.ClearProjectError();
            }
            catch (System.Xml.XmlException ex)
            {
                ProjectData.SetProjectError(ex);
                System.Xml.XmlException ex2 = ex;
                Logger.HandleXmlFileError(lspecFile, "read", ex2);
                ProjectData.ClearProjectError();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex3 = ex;
                Logger.LogWarning($"Unexpected error in {nameof(Settings)}.{nameof(RefreshViewSettings)}: {ex3.Message}");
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
        /// Sets IsChecked on every entry of every project details category. An empty ProjectDetails
        /// or an empty category changes nothing.
        /// </summary>
        private void CheckAllProjectDetails(bool chk)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(CheckAllProjectDetails)}");

            foreach (ProjectDetailsCategory pdc in this.ProjectDetails)
            {
                foreach (ProjectDetailsEntry pde in pdc.Entries)
                {
                    pde.IsChecked = chk;
                }
            }
        }

        /// <summary>
        /// Opens the lot job sheet set editor on the double-clicked row. The editor works on a new
        /// object that copies Rule, ViewSheetSet and ExportPDFSettingsModel from the row.
        /// </summary>
        private void dgLotJobSheetSets_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(dgLotJobSheetSets_MouseDoubleClick)}");
            if (this.dgLotJobSheetSets.SelectedItem != null)
            {
                EditLotJobSheetSet editLotJobSheetSet = new EditLotJobSheetSet(this.doc);
                // Here the spec file is resolved from the document rather than taken from this
                // window's lspecFile field.
                editLotJobSheetSet.lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.doc);
                editLotJobSheetSet.OriginalOpt = (LotJobSheetSet)this.dgLotJobSheetSets.SelectedItem; // OriginalOpt from dgLotJobSheetSets.SelectedItem
                LotJobSheetSet lotJobSheetSet1 = new LotJobSheetSet();
                lotJobSheetSet1.Rule = editLotJobSheetSet.OriginalOpt.Rule;
                lotJobSheetSet1.ViewSheetSet = editLotJobSheetSet.OriginalOpt.ViewSheetSet;
                lotJobSheetSet1.ExportPDFSettingsModel = editLotJobSheetSet.OriginalOpt.ExportPDFSettingsModel;
                editLotJobSheetSet.EditOpt = lotJobSheetSet1;
                // With no PDF settings stored on the row, the first entry of the editor's list is
                // used, so that list must hold at least one item.
                if (editLotJobSheetSet.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings == null)
                    editLotJobSheetSet.EditOpt.ExportPDFSettingsModel = editLotJobSheetSet.ExportPDFSettingsList[0]; // set default
                else
                {
                    // Looks up the entry in the editor's own list that wraps the same
                    // ExportPDFSettings instance, so the editor's selection binds to an item from
                    // its list. If none matches, EditOpt keeps the row's model.
                    IEnumerable<ExportPDFSettingsModel> exportpdfsettingsmodels = from o in editLotJobSheetSet.ExportPDFSettingsList
                                                                                  where object.ReferenceEquals(o.ExportPDFSettings, (object)editLotJobSheetSet.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings)
                                                                                  select o;
                    if (exportpdfsettingsmodels.Count<ExportPDFSettingsModel>() > 0)
                        editLotJobSheetSet.EditOpt.ExportPDFSettingsModel = exportpdfsettingsmodels.ElementAtOrDefault(0);  // select the one with the same reference
                }
                bool? nullable = editLotJobSheetSet.ShowDialog();
                bool flag = true;
                // This is true only when ShowDialog returned true. A false or null result fails
                // both tests.
                if (nullable.GetValueOrDefault() == flag & nullable != false)
                {
                    // The row object itself is updated and marked checked, so the grid holds the
                    // edited values before the refresh.
                    editLotJobSheetSet.OriginalOpt.IsChecked = true;
                    editLotJobSheetSet.OriginalOpt.ExportPDFSettingsModel = editLotJobSheetSet.EditOpt.ExportPDFSettingsModel;
                    editLotJobSheetSet.OriginalOpt.Rule = editLotJobSheetSet.EditOpt.Rule;
                    List<LotJobSheetSet> lotJobSheetSets = new List<LotJobSheetSet>();
                    lotJobSheetSets.Add(lotJobSheetSet1);
                    // lotJobSheetSet1 is the same object as EditOpt, so the list saved here holds
                    // the edited values.
                    SettingTools.SaveLotJobSheetSets(this.doc, lotJobSheetSets);
                    RefreshLotJobSheetSets("");
                }
            }
        }

        private void dgLotJobSheetSets_Load(object sender, MouseButtonEventArgs e){
            Logger.LogDebug($"{nameof(Settings)}.{nameof(dgLotJobSheetSets_Load)}");
            foreach (LotJobSheetSet row in this.dgLotJobSheetSets.ItemsSource)
            {
                if (row.IsChecked)
                {
                }
            }
        }


        private void SetAuthenticationButtonLabel()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(SetAuthenticationButtonLabel)}");
            // The button shows "Login" or "Logout" depending on whether OAuthHandler holds a user.
            AuthenticationButtonLabel = GetAuthenticationButtonLabel();
        }

        private void SetUserInformation()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(SetUserInformation)}");
            // Stores the user details from the Autodesk Platform Services helper on the
            // APSUserInformation property.
            APSUserInformation = APSTools.GetUserInformation();
        }

        private string GetAuthenticationButtonLabel()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(GetAuthenticationButtonLabel)}");
            if (OAuthHandler.User == null)
            {
                return "Login";
            }
            return "Logout";
        }

        /// <summary>
        /// Each access of this property builds a new RelayCommand bound to the Execute and
        /// CanExecute methods below. The same pattern is used by the other command properties.
        /// </summary>
        public ICommand CreateDefaultPrimarySolveViewCommand
        {
            get
            {
                return new RelayCommand(param => this.CreateDefaultPrimarySolveViewCommand_Execute(param), param => this.CreateDefaultPrimarySolveViewCommand_CanExecute(param));
            }
        }

        /// <summary>
        /// Disables the command once a default primary solve view has been created. The Execute
        /// method sets that flag on success.
        /// </summary>
        private bool CreateDefaultPrimarySolveViewCommand_CanExecute(object obj)
        {
            if (DefaultPrimarySolveViewExist)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Creates a floor plan on the level nearest zero elevation and configures its view range
        /// and display. It then tags the plan with the solve view schema, stores it as the primary
        /// solve view and refreshes the window.
        /// </summary>
        private void CreateDefaultPrimarySolveViewCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(CreateDefaultPrimarySolveViewCommand_Execute)}");
            try
            {
                ElementId id = null;

                // get level with elevation closest to zero
                FilteredElementCollector lvlCollector = new FilteredElementCollector(this.doc);
                lvlCollector.OfClass(typeof(Level));
                Level lvl = null;
                // Keeps the level with the smallest absolute elevation, and the first one found
                // wins a tie. For example, levels at -3, 0.5 and 4 give 0.5, because |0.5| is
                // below |-3|. If the document has no levels, lvl stays null and the error from
                // lvl.Id is handled by the catch below.
                foreach (Level level in lvlCollector)
                {
                    if (lvl == null)
                        lvl = level;
                    else
                    {
                        if (Math.Abs(level.Elevation) < Math.Abs(lvl.Elevation)) lvl = level;
                    }
                }

                // create and set primary solve view
                using (Transaction t = new Transaction(doc, "Create Primary Solve View"))
                {
                    t.Start();

                    // Uses the document's default floor plan view family type, so the new view
                    // follows the project's default.
                    var viewFamilyType = doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan);
                    ViewPlan viewPlan = ViewPlan.Create(doc, viewFamilyType, lvl.Id);
                    viewPlan.Name = GarbeRenDefaults.DefaultPrimarySolveViewName;

                    // view range
                    var viewRange = viewPlan.GetViewRange();
                    // Linking these planes to the view's own level makes them relative to it.
                    viewRange.SetLevelId(Autodesk.Revit.DB.PlanViewPlane.CutPlane, lvl.Id);
                    viewRange.SetLevelId(Autodesk.Revit.DB.PlanViewPlane.BottomClipPlane, lvl.Id);
                    viewRange.SetLevelId(Autodesk.Revit.DB.PlanViewPlane.ViewDepthPlane, lvl.Id);
                    // The top clip plane keeps its own level and is only given an offset of 500,
                    // in Revit internal units.
                    viewRange.SetOffset(Autodesk.Revit.DB.PlanViewPlane.TopClipPlane, 500);
                    // The edited range takes effect only when it is passed back to the view.
                    viewPlan.SetViewRange(viewRange);

                    // display mode
                    viewPlan.DisplayStyle = DisplayStyle.Wireframe;
                    viewPlan.DetailLevel = ViewDetailLevel.Medium;

                    // identity data
                    IElementDao elemDao = ElementDaoFactory.Create(viewPlan);
                    // Attaches to the new view an entity created from the solve view schema,
                    // through the element DAO.
                    elemDao.SetEntity(EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.SolveViewSchema((ElementDao)elemDao)));

                    t.Commit();

                    // The id is read after Commit, so it refers to a view that now exists in the
                    // document.
                    id = viewPlan.Id;
                }

                SettingTools.SaveElemIdProjectSetting(this.doc, SchemaProvider.PrimarySolveViewSchema(), id);

                // The view groups are saved again, next to the new primary view setting.
                SettingTools.SaveViewGroups(doc, ViewGroupType.SolveViews, SolveViewGroups.ToList());
                System.Windows.MessageBox.Show("Primary solve view *GarbeRen Solve* has been created.", "Primary Solve View Created", MessageBoxButton.OK, MessageBoxImage.Information);
                // Turning this flag on makes CanExecute return false, which greys out the command.
                DefaultPrimarySolveViewExist = true;    // disable command execution opon completion
                // The refresh loads the new view into SolveViews and matches it to the stored
                // primary id.
                RefreshViewSettings();    // refresh solve view list
            }

            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("creating Primary Solve View");
                Logger.LogError(nameof(CreateDefaultPrimarySolveViewCommand_Execute), ex2);
                ProjectData.ClearProjectError();
            }
        }

        public ICommand ViewGroupClickCommand
        {
            get
            {
                return new RelayCommand(param => this.ViewGroupClickCommand_Execute((ViewGroup)param), param => this.ViewGroupClickCommand_CanExecute(param));
            }
        }

        private bool ViewGroupClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// The parameter is cast to ViewGroup. The group's current check state is applied to all
        /// its views, which keeps them in step with the group checkbox.
        /// </summary>
        private void ViewGroupClickCommand_Execute(ViewGroup vg)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(ViewGroupClickCommand_Execute)}");
            vg.CheckAllViews(vg.IsChecked.Value, false); // check/uncheck all views
        }

        public ICommand AddSolveRoutineCommand
        {
            get
            {
                return new RelayCommand(param => this.AddSolveRoutine_Execute(), param => this.AddSolveRoutine_CanExecute(param));
            }
        }

        private bool AddSolveRoutine_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Opens the solve routine editor on a blank routine. A null OriginalSolveRoutine marks the
        /// edit as a new entry rather than a change to an existing one.
        /// </summary>
        private void AddSolveRoutine_Execute()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(AddSolveRoutine_Execute)}");
            try
            {
                Views.EditSolveRoutine editSolveRoutine = new Views.EditSolveRoutine(this.doc);
                editSolveRoutine.lspecFile = this.lspecFile;
                editSolveRoutine.OriginalSolveRoutine = null;
                RevitSolveRoutine tmpSolveRoutine = new RevitSolveRoutine();
                editSolveRoutine.tmpSolveRoutine = tmpSolveRoutine;

                if ((bool?)editSolveRoutine.ShowDialog() == true)
                {

                    // The new routine is added to the lspecFile only when the dialog returns true,
                    // and the grid is then reloaded.
                    SettingTools.AddSolveRoutine(editSolveRoutine.lspecFile, (RevitSolveRoutine)editSolveRoutine.tmpSolveRoutine);
                    RefreshSolveRoutines();
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("adding solve routine");
                Logger.LogError(nameof(AddSolveRoutine_Execute), ex2);
                ProjectData.ClearProjectError();
            }
        }

        public ICommand EditSolveRoutineCommand
        {
            get
            {
                return new RelayCommand(param => this.EditSolveRoutine_Execute(), param => this.EditSolveRoutine_CanExecute(param));
            }
        }

        /// <summary>
        /// Editing needs exactly one selected routine, because Execute uses SelectedItem.
        /// </summary>
        private bool EditSolveRoutine_CanExecute(object obj)
        {
            if (this.dgSolveRoutines.SelectedItems.Count == 1)
            {
                return true;
            }
            return false;
        }

        private void EditSolveRoutine_Execute()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(EditSolveRoutine_Execute)}");
            this.EditSolveRoutine((RevitSolveRoutine)this.dgSolveRoutines.SelectedItem);
        }

        public ICommand DeleteSolveRoutineCommand
        {
            get
            {
                return new RelayCommand(param => this.DeleteSolveRoutine_Execute(), param => this.DeleteSolveRoutine_CanExecute(param));
            }
        }

        /// <summary>
        /// Deleting, disabling and enabling accept one or more selected routines.
        /// </summary>
        private bool DeleteSolveRoutine_CanExecute(object obj)
        {
            if (this.dgSolveRoutines.SelectedItems.Count > 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Asks for confirmation, then removes each selected routine from the lspecFile one at a
        /// time. The grid is reloaded only after the loop, so the selection being iterated does not
        /// change during it.
        /// </summary>
        private void DeleteSolveRoutine_Execute()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(DeleteSolveRoutine_Execute)}");
            try
            {
                if (MessageBox.Show("Delete selected Solve Routine(s)?", "Delete?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    foreach (RevitSolveRoutine sr in this.dgSolveRoutines.SelectedItems)
                    {
                        SettingTools.DeleteSolveRoutine(this.lspecFile, sr);
                    }
                    RefreshSolveRoutines();
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("deleting solve routine");
                Logger.LogError(nameof(DeleteSolveRoutine_Execute), ex2);
                ProjectData.ClearProjectError();
            }
        }

        public ICommand DisableSolveRoutineCommand
        {
            get
            {
                return new RelayCommand(param => this.DisableSolveRoutineCommand_Execute(), param => this.DisableSolveRoutineCommand_CanExecute(param));
            }
        }

        private bool DisableSolveRoutineCommand_CanExecute(object obj)
        {
            if (this.dgSolveRoutines.SelectedItems.Count > 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Changes IsEnabled on each selected routine object in place and writes it back under its
        /// own GUID. The grid is reloaded once after all writes.
        /// </summary>
        private void DisableSolveRoutineCommand_Execute()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(DisableSolveRoutineCommand_Execute)}");
            try
            {
                foreach (RevitSolveRoutine sr in this.dgSolveRoutines.SelectedItems)
                {
                    sr.IsEnabled = false;
                    SettingTools.EditSolveRoutine(this.lspecFile, sr, sr.GUID);
                }
                RefreshSolveRoutines();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("disabling solve routinne");
                Logger.LogError(nameof(DisableSolveRoutineCommand_Execute), ex2);
                ProjectData.ClearProjectError();
            }
        }

        public ICommand EnableSolveRoutineCommand
        {
            get
            {
                return new RelayCommand(param => this.EnableSolveRoutineCommand_Execute(), param => this.EnableSolveRoutineCommand_CanExecute(param));
            }
        }

        private bool EnableSolveRoutineCommand_CanExecute(object obj)
        {
            if (this.dgSolveRoutines.SelectedItems.Count > 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// The same steps as disabling, with IsEnabled set to true.
        /// </summary>
        private void EnableSolveRoutineCommand_Execute()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(EnableSolveRoutineCommand_Execute)}");
            try
            {
                foreach (RevitSolveRoutine sr in this.dgSolveRoutines.SelectedItems)
                {
                    sr.IsEnabled = true;
                    SettingTools.EditSolveRoutine(this.lspecFile, sr, sr.GUID);
                }
                RefreshSolveRoutines();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("enabling solve routine");
                Logger.LogError(nameof(EnableSolveRoutineCommand_Execute), ex2);
                ProjectData.ClearProjectError();
            }
        }

        public ICommand AddProjectFileCommand
        {
            get
            {
                return new RelayCommand(param => this.AddProjectFile_Execute(), param => this.AddProjectFile_CanExecute(param));
            }
        }
        /// <summary>
        /// Adding a project file is always allowed.
        /// </summary>
        private bool AddProjectFile_CanExecute(object obj)
        {
            return true;
        }
    }
}
