/*
 * A WPF window that edits, view by view, the interior auto-dimension mode of one wall override,
 * with the window as its own DataContext. IsModalDialog chooses between two ways of working. As a
 * modal dialog, Save and Close only set DialogResult and close. As a modeless window, each action
 * stores a request in m_Handler and raises m_ExEvent so that Revit can run it, and WaitingForRevit
 * blocks closing in the meantime. PrepareForEdit must run after both override objects hold their
 * views, because it loads project defaults and resolves each view's mode. SaveCommand_CanExecute
 * compares the edited copy with the original and records IsDirty and IsValid, which SaveAndClose
 * reads later.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{

    /// <summary>
    /// Interaction logic for EditIntAutoDimWallOverride.xaml
    /// </summary>
    public partial class EditIntAutoDimWallOverride : Window
    {

        /// <summary>
        /// Every load, closing, closed, save and close path branches on this flag: true means modal
        /// dialog, false means modeless window driven through the external event.
        /// </summary>
        public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditIntAutoDimWallOverride));
        public bool IsModalDialog
        {
            get { return (bool)GetValue(IsModalDialogProperty); }
            set { SetValue(IsModalDialogProperty, value); }
        }

        public static readonly DependencyProperty ShowSelectedObjectCountProperty = DependencyProperty.Register("ShowSelectedObjectCount", typeof(bool), typeof(EditIntAutoDimWallOverride));
        public bool ShowSelectedObjectCount
        {
            get { return (bool)GetValue(ShowSelectedObjectCountProperty); }
            set { SetValue(ShowSelectedObjectCountProperty, value); }
        }

        /// <summary>
        /// Set to true before a Refresh, Save or SaveAndClose request is raised; while it is true,
        /// a modeless window cancels every attempt to close.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditIntAutoDimWallOverride));
        public bool WaitingForRevit
        {
            get { return (bool)GetValue(WaitingForRevitProperty); }
            set { SetValue(WaitingForRevitProperty, value); }
        }

        /// <summary>
        /// Written by SaveCommand_CanExecute: it names the first checked view that has no mode, and
        /// is empty otherwise.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditIntAutoDimWallOverride));
        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }

        public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register("SelElemCount", typeof(int), typeof(EditIntAutoDimWallOverride));
        public int SelElemCount
        {
            get { return (int)GetValue(SelElemCountProperty); }
            set { SetValue(SelElemCountProperty, value); }
        }

        /// <summary>
        /// The copy being edited; SaveCommand_CanExecute matches its views to
        /// OriginalIntAutoDimWallOverride by view id to detect changes.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimWallOverrideProperty = DependencyProperty.Register("IntAutoDimWallOverride", typeof(Models.IntAutoDimWallOverride), typeof(EditIntAutoDimWallOverride));
        public Models.IntAutoDimWallOverride IntAutoDimWallOverride
        {
            get { return (Models.IntAutoDimWallOverride)GetValue(IntAutoDimWallOverrideProperty); }
            set { SetValue(IntAutoDimWallOverrideProperty, value); }
        }

        /// <summary>
        /// The choices of mode; code that assigns a mode to a view looks up the entry in this
        /// collection with the wanted Value and assigns that instance.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimWallModesProperty = DependencyProperty.Register("IntAutoDimWallModes", typeof(ObservableCollection<EnumModel>), typeof(EditIntAutoDimWallOverride));
        public ObservableCollection<EnumModel> IntAutoDimWallModes
        {
            get { return (ObservableCollection<EnumModel>)GetValue(IntAutoDimWallModesProperty); }
            set { SetValue(IntAutoDimWallModesProperty, value); }
        }


        #region ALL COMMANDS

        // refresh all
        private void RefreshLabels()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditIntAutoDimWallOverride), nameof(RefreshLabels)));

            // The request field is set before Raise so the handler finds the right request when
            // Revit runs the event.
            WaitingForRevit = true;
            m_Handler.request = EditIntAutoDimWallOverrideRequest.RefreshLabels;
            m_ExEvent.Raise();
        }
        private void Window_Loaded(Object sender, RoutedEventArgs e)
        {
            // Only a modeless window asks Revit to refresh on load; a modal one relies on what the
            // caller has set.
            if (!IsModalDialog) RefreshLabels();
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // A modal dialog always closes without prompting.
            if (!IsModalDialog)
            {
                if (WaitingForRevit)
                {
                    e.Cancel = true; //cancel closing loading action; will close after.
                    return;
                }
                else if (RedXClose)
                {
                    // cancel close and exit because it will move to closed action.
                    // now we ask the user if they want to save unsaved changes
                    e.Cancel = true;
                    // SaveAndClose clears RedXClose, so a later Close call, with WaitingForRevit
                    // false, passes through this handler without being cancelled.
                    SaveAndClose();
                }
            }
        }
        private void Window_Closed(Object sender, EventArgs e)
        {
            // must break the data binding to enable GC to clean up Window and ViewModel
            DataContext = null;
            if (!IsModalDialog)
            {
                // also dispose of the External Event and Handler and remove Reference in App
                m_ExEvent.Dispose();
                m_ExEvent = null;
                m_Handler = null;
                ExtApp.thisApp.EditIntAutoDimWallOverride = null;
            }
        }

        /// <summary>
        /// The handler and event are used only by a modeless window; Window_Closed disposes the
        /// event and clears both references.
        /// </summary>
        public EditIntAutoDimWallOverrideHandler m_Handler;
        public ExternalEvent m_ExEvent;
        public Autodesk.Revit.DB.View ActiveView;
        public bool RedXClose;
        /// <summary>
        /// IsDirty and IsValid change only when SaveCommand_CanExecute runs; both start as false,
        /// so until that predicate runs, closing never prompts.
        /// </summary>
        private bool IsDirty;
        private bool IsValid;
        public Models.IntAutoDimWallOverride OriginalIntAutoDimWallOverride;
        /// <summary>
        /// Project defaults loaded by PrepareForEdit; an unchecked view takes its mode from them
        /// through UpdateWallInstanceDimMode.
        /// </summary>
        public IntAutoDimWallMode ProjIntAutoDimWallMode;
        public List<Models.WallTypeModel> ProjIntAutoDimWallTypes;
        public List<Models.ViewGroup> IntAutoDimViewGroups;

        // internal logic to save before closing the dialog
        private void SaveAndClose()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditIntAutoDimWallOverride), nameof(SaveAndClose)));

            RedXClose = false;

            // The prompt appears only if the last evaluation of the save predicate found a valid
            // change; in every other case the Close request is raised at once and edits are
            // dropped.
            if ((IsDirty) && (IsValid))
            {
                MessageBoxResult messageBoxResult = MessageBox.Show("Save changes to Wall Override?", "Save?",
                                                                        MessageBoxButton.YesNo, MessageBoxImage.Question);
                if (messageBoxResult == MessageBoxResult.Yes)
                {
                    // save action followed by close action
                    WaitingForRevit = true;
                    m_Handler.request = EditIntAutoDimWallOverrideRequest.SaveAndClose;
                    m_ExEvent.Raise();
                }
                else
                {
                    // close action
                    m_Handler.request = EditIntAutoDimWallOverrideRequest.Close;
                    m_ExEvent.Raise();
                }
            }
            else
            {
                // close action
                m_Handler.request = EditIntAutoDimWallOverrideRequest.Close;
                m_ExEvent.Raise();
            }
        }



        /// <summary>
        /// Both loops apply the same rule, once to the edited copy and once to the original. A
        /// checked view keeps its override but gets the matching instance from IntAutoDimWallModes.
        /// An unchecked view has its mode worked out again from the project defaults for the wall
        /// element of the edited copy.
        /// </summary>
        public void PrepareForEdit(Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditIntAutoDimWallOverride), nameof(PrepareForEdit)));
            //lets load some details from project and set current instance values
            string xml = GarbeRenDefaults.GetGarbeRenXML(doc);
            // The stored integer is cast straight to IntAutoDimWallMode.
            ProjIntAutoDimWallMode = (IntAutoDimWallMode)SettingTools.GetIntegerProjectSetting(doc, SchemaProvider.IntAutoDimWallModeSchema());
            ProjIntAutoDimWallTypes = SettingTools.GetWallTypes(doc);
            // The GarbeRen XML read above is used only to build the view groups.
            IntAutoDimViewGroups = SettingTools.GetIntAutoDimViewGroups(xml, doc);

            // reset dims on views
            foreach (Models.ViewModel vm in IntAutoDimWallOverride.Views)
            {
                if (vm.IsChecked == true)
                {
                    foreach (Models.EnumModel m in IntAutoDimWallModes)
                    {
                        // If no entry has the view's Value, the view keeps its current mode
                        // object.
                        if (m.Value == vm.IntAutoDimWallMode.Value)
                        {
                            vm.IntAutoDimWallMode = m;
                            break;
                        }
                    }
                }
                else
                {
                    vm.UpdateWallInstanceDimMode(IntAutoDimWallOverride.Elem, ProjIntAutoDimWallMode, ProjIntAutoDimWallTypes, IntAutoDimViewGroups, IntAutoDimWallModes.ToList());
                }
            }

            foreach (Models.ViewModel vm in OriginalIntAutoDimWallOverride.Views)
            {
                if (vm.IsChecked == true)
                {
                    foreach (Models.EnumModel m in IntAutoDimWallModes)
                    {
                        if (m.Value == vm.IntAutoDimWallMode.Value)
                        {
                            vm.IntAutoDimWallMode = m;
                            break;
                        }
                    }
                }
                else
                {
                    vm.UpdateWallInstanceDimMode(IntAutoDimWallOverride.Elem, ProjIntAutoDimWallMode, ProjIntAutoDimWallTypes, IntAutoDimViewGroups, IntAutoDimWallModes.ToList());
                }
            }
        }

       

        public ICommand OverrideViewDimModesCommand
        {
            get
            {
                // Each read of the property creates a new RelayCommand; the parameter is turned
                // into an int by Convert.ToInt32.
                return new RelayCommand(
                    new Action<object>(param => OverrideViewDimModesCommand_Execute(Convert.ToInt32(param))),
                    new Predicate<object>(param => OverrideViewDimModesCommand_CanExecute(param))
                    );
            }
        }
        private bool OverrideViewDimModesCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Acts on every row selected in dgViews. For example, a parameter of 2 checks each
        /// selected view and gives it the entry with Value 2. A parameter of -1 unchecks each one
        /// and restores the mode it takes from the project defaults. If no entry has the requested
        /// Value, the view is checked but keeps its old mode.
        /// </summary>
        private void OverrideViewDimModesCommand_Execute(int _override)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditIntAutoDimWallOverride), nameof(OverrideViewDimModesCommand_Execute)));

            foreach (Models.ViewModel vm in dgViews.SelectedItems)
            {
                if (_override >= 0)
                {
                    vm.IsChecked = true;
                    foreach (Models.EnumModel m in IntAutoDimWallModes)
                    {
                        if (m.Value == _override)
                        {
                            vm.IntAutoDimWallMode = m;
                            break;
                        }
                    }
                }
                else
                {
                    vm.IsChecked = false;
                    vm.UpdateWallInstanceDimMode(IntAutoDimWallOverride.Elem, ProjIntAutoDimWallMode, ProjIntAutoDimWallTypes, IntAutoDimViewGroups, IntAutoDimWallModes.ToList());
                }
            }
        }

        public ICommand ViewCheckedCommand
        {
            get
            {
                return new RelayCommand(
                    new Action<object>(param => ViewCheckedCommand_Execute((Models.ViewModel)param)),
                    new Predicate<object>(param => ViewCheckedCommand_CanExecute(param))
                    );
            }
        }
        private bool ViewCheckedCommand_CanExecute(object obj)
        {
            return true;
        }

        private void ViewCheckedCommand_Execute(Models.ViewModel vm)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditIntAutoDimWallOverride), nameof(ViewCheckedCommand_Execute)));

            // A view that has just been unchecked goes back to the mode from the project defaults;
            // a checked view keeps its current mode until the user changes it.
            if (vm.IsChecked == false)
                vm.UpdateWallInstanceDimMode(IntAutoDimWallOverride.Elem, ProjIntAutoDimWallMode, ProjIntAutoDimWallTypes, IntAutoDimViewGroups, IntAutoDimWallModes.ToList());
        }

        public ICommand SaveCommand
        {
            get
            {
                return new RelayCommand(
                    new Action<object>(SaveCommand_Execute),
                    new Predicate<object>(SaveCommand_CanExecute)
                    );
            }
        }
        private bool SaveCommand_CanExecute(object obj)
        {
            foreach (Models.ViewModel vm in IntAutoDimWallOverride.Views)
            {
                // The first IsChecked test admits null but the last excludes it, so only a checked
                // view with a mode Value below 0 fails, for example a checked view whose mode has
                // Value -1.
                if (((vm.IsChecked == null) || (vm.IsChecked == true)) && ((vm.IntAutoDimWallMode.Value < 0) && (vm.IsChecked != null)))
                {
                    IsDirty = false;
                    IsValid = false;
                    ErrorMessage = "Select Dimension Mode for '" + vm.ViewTypeAndTitle + "'";
                    return false;
                }
            }

            // Pass two runs only when every checked view has a mode. It pairs each edited view
            // with the original that has the same view id and stops at the first difference: a
            // change of checked state, counted only when neither side is null, or a change of mode
            // Value.
            foreach (Models.ViewModel vmModified in IntAutoDimWallOverride.Views)
            {

                foreach (Models.ViewModel vmOriginal in OriginalIntAutoDimWallOverride.Views)
                {
                    if (vmModified.View.Id.Value == vmOriginal.View.Id.Value)
                    {
                        if ((vmModified.IsChecked.HasValue && vmOriginal.IsChecked.HasValue && vmModified.IsChecked != vmOriginal.IsChecked) ||
                            (vmModified.IntAutoDimWallMode.Value != vmOriginal.IntAutoDimWallMode.Value))
                        {
                            IsDirty = true;
                            IsValid = true;
                            ErrorMessage = "";
                            return true;
                        }
                        // View ids are taken as unique, so the search stops at the first match; an
                        // edited view with no match in the original is ignored.
                        break;
                    }
                }
            }
            // A valid edit with no change disables Save and makes SaveAndClose close without
            // prompting.
            IsDirty = false;
            IsValid = true;
            ErrorMessage = "";
            return false;
        }
        private void SaveCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditIntAutoDimWallOverride), nameof(SaveCommand_Execute)));

            if (IsModalDialog)
            {
                // Setting DialogResult returns control to the code that called ShowDialog, which
                // then reads the edited properties from the window.
                DialogResult = true;
                Close();
            }
            else
            {
                WaitingForRevit = true;
                m_Handler.request = EditIntAutoDimWallOverrideRequest.Save;
                m_ExEvent.Raise(); // triggers the handler's Execute method to run
            }

        }

        public ICommand CloseCommand
        {
            get
            {
                // The parameter is cast to ObjectOpt, but CloseCommand_Execute does not read it.
                return new RelayCommand(
                    new Action<object>(param => CloseCommand_Execute((ObjectOpt)param)),
                    new Predicate<object>(param => CloseCommand_CanExecute(param))
                    );
            }
        }
        private bool CloseCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CloseCommand_Execute(Models.ObjectOpt oo)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditIntAutoDimWallOverride), nameof(CloseCommand_Execute)));

            // A modal dialog closes with DialogResult false and no save prompt; a modeless one
            // goes through the save prompt.
            if (IsModalDialog)
            {
                DialogResult = false;
                Close();
            }
            else
            {
                // handle Save and Close logic
                SaveAndClose();
            }
        }

        #endregion

        public EditIntAutoDimWallOverride(Autodesk.Revit.DB.View v)
        {

            // The initial state: no prompt until the save predicate runs, and any close that does
            // not come from the commands is treated as the red X.
            RedXClose = true;
            IsDirty = false;
            IsValid = false;
            ProjIntAutoDimWallMode = IntAutoDimWallMode.ShowUsingGarbeRenSettings;
            InitializeComponent();
            ActiveView = v;
            // Both overrides start empty; the code that creates the window replaces them before
            // PrepareForEdit runs.
            IntAutoDimWallOverride = new Models.IntAutoDimWallOverride(null); // temp null passed
            OriginalIntAutoDimWallOverride = new Models.IntAutoDimWallOverride(null);
            ShowSelectedObjectCount = true; // elements selected
            IntAutoDimWallModes = new ObservableCollection<Models.EnumModel>(GarbeRenDefaults.GetIntAutoDimWallModes());
            // Setting the DataContext to the window itself lets the XAML bind directly to the
            // dependency properties and commands declared here.
            DataContext = this;

        }
    }
}
