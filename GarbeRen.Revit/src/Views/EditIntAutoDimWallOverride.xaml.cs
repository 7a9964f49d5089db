/*
 * Edits the per-view wall dimension mode overrides of one element in a WPF window, holding an
 * edited copy (IntAutoDimWallOverride) and an unedited copy (OriginalIntAutoDimWallOverride) whose
 * rows are compared to decide whether anything changed. When IsModalDialog is false, every step
 * that needs Revit is handed off: the window sets m_Handler.request, raises m_ExEvent and, for
 * refresh and save, sets WaitingForRevit, which makes Window_Closing cancel any close. When
 * IsModalDialog is true, the window only sets DialogResult and closes. The project mode, wall
 * types and view groups loaded by PrepareForEdit feed every later recalculation of unchecked rows.
 * SaveCommand_CanExecute both validates the rows and records IsDirty and IsValid, and SaveAndClose
 * reads those flags to decide whether to ask about saving.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views;
/// <summary>
/// For showing Wall Dimension settings
/// </summary>
public partial class EditIntAutoDimWallOverride : Window
{
    #region xaml code behind
    /// <summary>
    /// RedXClose starts true so the first close attempt is intercepted by Window_Closing. IsDirty
    /// and IsValid start false, so SaveAndClose will not prompt until SaveCommand_CanExecute has
    /// run at least once. DataContext is set to the window itself, so the XAML binds directly to
    /// the dependency properties below.
    /// </summary>
    public EditIntAutoDimWallOverride(View v)
    {
        // mark as not dirty/invalid to start
        RedXClose = true;
        IsDirty = false;
        IsValid = false;

        // projectsettings
        ProjIntAutoDimWallMode = (IntAutoDimWallMode)(-1);

        // load xaml
        InitializeComponent();

        // mark properties
        ActiveView = v;

        // initialize DataContext(s)
        this.IntAutoDimWallOverride = new(_elem: null);
        // The original is a separate instance from the edited override, so dirty checking compares
        // two independent sets of rows. Both start from a null element.
        OriginalIntAutoDimWallOverride = new(_elem: null);
        ShowSelectedObjectCount = true;
        // The modes are copied into an ObservableCollection. PrepareForEdit and the commands look
        // up entries in this collection by Value and assign those same instances to the rows.
        IntAutoDimWallModes = new(GarbeRenDefaults.GetIntAutoDimWallModes());

        // apply the DataContext
        this.DataContext = this;
    }
    #endregion

    #region IsModalDialog
    /// <summary>
    /// Registered without metadata, so it defaults to false and the window takes the external-event
    /// path. Set it before the window loads, because Loaded, Closing and Closed each branch on it.
    /// No modal path reads m_Handler or m_ExEvent.
    /// </summary>
    public bool IsModalDialog
    {
        get => (bool)GetValue(IsModalDialogProperty);
        set => SetValue(IsModalDialogProperty, value);
    }
    public static readonly DependencyProperty IsModalDialogProperty =
        DependencyProperty.Register(
          name: nameof(IsModalDialog),
          propertyType: typeof(bool),
          ownerType: typeof(EditIntAutoDimWallOverride));
    #endregion

    #region ShowSelectedObjectCount
    public bool ShowSelectedObjectCount
    {
        get { return (bool)GetValue(ShowSelectedObjectCountProperty); }
        set { SetValue(ShowSelectedObjectCountProperty, value); }
    }
    public static readonly DependencyProperty ShowSelectedObjectCountProperty =
        DependencyProperty.Register(
          name: nameof(ShowSelectedObjectCount),
          propertyType: typeof(bool),
          ownerType: typeof(EditIntAutoDimWallOverride));
    #endregion

    #region WaitingForRevit
    /// <summary>
    /// This class only ever sets it to true. While it stays true, Window_Closing cancels every
    /// close attempt.
    /// </summary>
    public bool WaitingForRevit
    {
        get => (bool)GetValue(WaitingForRevitProperty);
        set => SetValue(WaitingForRevitProperty, value);
    }
    public static readonly DependencyProperty WaitingForRevitProperty =
        DependencyProperty.Register(
          name: nameof(WaitingForRevit),
          propertyType: typeof(bool),
          ownerType: typeof(EditIntAutoDimWallOverride));
    #endregion

    #region ErrorMessage
    /// <summary>
    /// Written by SaveCommand_CanExecute: it names the offending row when validation fails and is
    /// set to an empty string when validation passes.
    /// </summary>
    public string ErrorMessage
    {
        get => (string)GetValue(ErrorMessageProperty);
        set => SetValue(value: value, dp: ErrorMessageProperty);
    }
    public static readonly DependencyProperty ErrorMessageProperty =
        DependencyProperty.Register(
          name: nameof(ErrorMessage),
          propertyType: typeof(string),
          ownerType: typeof(EditIntAutoDimWallOverride));
    #endregion

    #region SelElemCount
    /// <summary>
    /// Registered without metadata, so it reads 0 until something assigns it. Nothing in this class
    /// assigns it.
    /// </summary>
    public int SelElemCount
    {
        get => (int)GetValue(SelElemCountProperty);
        set => SetValue(value: value, dp: SelElemCountProperty);
    }
    public static readonly DependencyProperty SelElemCountProperty =
        DependencyProperty.Register(
          name: nameof(SelElemCount),
          propertyType: typeof(int),
          ownerType: typeof(EditIntAutoDimWallOverride));
    #endregion

    #region IntAutoDimWallOverride
    /// <summary>
    /// These rows are the ones the DataGrid and the commands change. Rows are matched to
    /// OriginalIntAutoDimWallOverride by view id when dirty state is computed.
    /// </summary>
    public IntAutoDimWallOverride IntAutoDimWallOverride
    {
        get => (IntAutoDimWallOverride)GetValue(IntAutoDimWallOverrideProperty); set => SetValue(IntAutoDimWallOverrideProperty, value);
    }
    public static readonly DependencyProperty IntAutoDimWallOverrideProperty =
        DependencyProperty.Register(
          name: nameof(IntAutoDimWallOverride),
          propertyType: typeof(IntAutoDimWallOverride),
          ownerType: typeof(EditIntAutoDimWallOverride));
    #endregion

    #region IntAutoDimWallModes
    public System.Collections.ObjectModel.ObservableCollection<EnumModel> IntAutoDimWallModes
    {
        get { return (System.Collections.ObjectModel.ObservableCollection<EnumModel>)GetValue(IntAutoDimWallModesProperty); }
        set { SetValue(IntAutoDimWallModesProperty, value); }
    }
    public static readonly DependencyProperty IntAutoDimWallModesProperty =
        DependencyProperty.Register(
          name: nameof(IntAutoDimWallModes),
          propertyType: typeof(System.Collections.ObjectModel.ObservableCollection<EnumModel>),
          ownerType: typeof(EditIntAutoDimWallOverride));
    #endregion

    #region LABELS
    /// <summary>
    /// Sets WaitingForRevit before raising the event, so the window cannot close while the label
    /// refresh is pending.
    /// </summary>
    private void RefreshLabels()
    {
        Logger.LogDebug($"{nameof(EditIntAutoDimWallOverride)}.{nameof(RefreshLabels)}");

        // wait for window to load, set request, and wait for revit to complete request
        this.WaitingForRevit = true;
        this.m_Handler.request = EditIntAutoDimWallOverrideRequest.RefreshLabels;
        this.m_ExEvent.Raise();
    }
    #endregion

    #region LOADED/CLOSING
    /// <summary>
    /// Only a modeless window asks Revit for labels. A modal window has no external event to raise.
    /// </summary>
    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        // populate labels
        if (!IsModalDialog) // external event will be used
            RefreshLabels();
    }
    /// <summary>
    /// Closing is cancelled outright while a request is pending. Otherwise, the first close coming
    /// from outside the commands (RedXClose still true) is cancelled and routed through
    /// SaveAndClose, which may prompt to save and raises the close request.
    /// </summary>
    private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
    {
        // if a request is present then we must wait for revit to complete the request before we close
        if (!IsModalDialog) // external event will be used
        {
            if (this.WaitingForRevit)
            {
                e.Cancel = true;
                return;
            }
            // SaveAndClose clears RedXClose, so a later Close is not intercepted again and the
            // window can actually close.
            if (this.RedXClose)
            {
                e.Cancel = true;
                this.SaveAndClose();
            }
        }
    }
    /// <summary>
    /// DataContext is cleared first so bindings let go of the window's data. In modeless mode the
    /// external event is disposed and the handler references are dropped. The application-level
    /// reference is reset so the window can be opened again.
    /// </summary>
    private void Window_Closed(object sender, EventArgs e)
    {
        this.DataContext = null;

        // dispose of external event
        if (!IsModalDialog) // external event will be used
        {
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
            //window was opened using a modeless dialog so set static member back to null
            ExtApp.thisApp.EditIntAutoDimWallOverride = null;
        }
    }
    /// <summary>
    /// Clearing RedXClose here means a close started from either the title bar or CloseCommand
    /// reaches Window_Closing only once with the flag set. The save prompt appears only when the
    /// last SaveCommand_CanExecute run found both a change and valid rows.
    /// </summary>
    private void SaveAndClose()
    {
        Logger.LogDebug($"{nameof(EditIntAutoDimWallOverride)}.{nameof(SaveAndClose)}");

        // reset
        if (this.RedXClose) this.RedXClose = false;

        // prompt user to continue
        if (this.IsDirty && this.IsValid)
        {
            // For example, when IsDirty and IsValid are both true and the user answers Yes,
            // WaitingForRevit is set and a SaveAndClose request is raised. Any other answer raises
            // a plain Close request.
            if (MessageBox.Show("Save changes to Wall Override?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                this.WaitingForRevit = true;
                this.m_Handler.request = EditIntAutoDimWallOverrideRequest.SaveAndClose;
                this.m_ExEvent.Raise();
            }
            else
            {
                // The Close request does not set WaitingForRevit, so Window_Closing will not block
                // the close that follows.
                this.m_Handler.request = EditIntAutoDimWallOverrideRequest.Close;
                this.m_ExEvent.Raise();
            }
        }
        else
        {
            this.m_Handler.request = EditIntAutoDimWallOverrideRequest.Close;
            this.m_ExEvent.Raise();
        }
    }
    #endregion

    #region VARIABLES
    /// <summary>
    /// Both are public and are not created in this class. They are only used when IsModalDialog is
    /// false.
    /// </summary>
    public EditIntAutoDimWallOverrideHandler m_Handler;
    public Autodesk.Revit.UI.ExternalEvent m_ExEvent;
    public View ActiveView;
    /// <summary>
    /// True means the next close reaching Window_Closing has not yet passed through SaveAndClose.
    /// </summary>
    public bool RedXClose;
    /// <summary>
    /// Set only by SaveCommand_CanExecute, so both flags reflect the most recent time WPF queried
    /// whether Save can run.
    /// </summary>
    private bool IsDirty;
    private bool IsValid;

    // knockout properties
    public IntAutoDimWallOverride OriginalIntAutoDimWallOverride;
    /// <summary>
    /// Holds -1 from the constructor until PrepareForEdit reads the project setting. This value,
    /// ProjIntAutoDimWallTypes and IntAutoDimViewGroups are passed to every
    /// UpdateWallInstanceDimMode call.
    /// </summary>
    public IntAutoDimWallMode ProjIntAutoDimWallMode;
    public List<WallTypeModel> ProjIntAutoDimWallTypes;
    public List<ViewGroup> IntAutoDimViewGroups;
    #endregion

    #region SUBMIT
    /// <summary>
    /// The project-level values are loaded first because the recalculation passes below depend on
    /// them. Then each override is processed in two passes. Checked rows keep their own mode,
    /// swapped for the matching instance from IntAutoDimWallModes. Rows that are false or null are
    /// recalculated from the element and project settings. The original override's rows are
    /// recalculated with the edited override's Elem.
    /// </summary>
    public void PrepareForEdit(Document doc)
    {
        Logger.LogDebug($"{nameof(EditIntAutoDimWallOverride)}.{nameof(PrepareForEdit)}");

        var xml = GarbeRenDefaults.GetGarbeRenXML(doc);

        // retrieve project wide setting
        this.ProjIntAutoDimWallMode = (IntAutoDimWallMode)SettingTools.GetIntegerProjectSetting(doc, SchemaProvider.IntAutoDimWallModeSchema());
        this.ProjIntAutoDimWallTypes = SettingTools.GetWallTypes(doc);
        this.IntAutoDimViewGroups = SettingTools.GetIntAutoDimViewGroups(xml, doc);

        // set previous view wall dim mode
        foreach (var vm in this.IntAutoDimWallOverride.Views.Where(f => f.IsChecked == true))
        {
            // set wall dim mode
            foreach (var am in this.IntAutoDimWallModes)
            {
                // Matching is by Value. If no entry has that Value, the row keeps the mode object
                // it already had.
                if (am.Value == vm.IntAutoDimWallMode.Value)
                {
                    vm.IntAutoDimWallMode = am;
                    break;
                }
            }
        }

        // initialize/calculate other view dim modes
        foreach (var vm in this.IntAutoDimWallOverride.Views.Where(f => f.IsChecked != true))
        {
            // call with no override dim mode
            vm.UpdateWallInstanceDimMode(
                elem: this.IntAutoDimWallOverride.Elem,
                ProjIntAutoDimWallMode: this.ProjIntAutoDimWallMode,
                ProjIntAutoDimWallTypes: this.ProjIntAutoDimWallTypes,
                IntAutoDimViewGroups: this.IntAutoDimViewGroups,
                IntAutoDimWallModes: this.IntAutoDimWallModes.ToList()
            );
        }

        // set original view wall dim mode
        foreach (var vm in this.OriginalIntAutoDimWallOverride.Views.Where(f => f.IsChecked == true))
        {
            // set wall dim mode
            foreach (var am in this.IntAutoDimWallModes)
            {
                if (am.Value == vm.IntAutoDimWallMode.Value)
                {
                    vm.IntAutoDimWallMode = am;
                    break;
                }
            }
        }

        // initialize/calculate other view dim modes
        foreach (var vm in this.OriginalIntAutoDimWallOverride.Views.Where(f => f.IsChecked != true))
        {
            // call with no override dim mode
            vm.UpdateWallInstanceDimMode(
                elem: this.IntAutoDimWallOverride.Elem,
                ProjIntAutoDimWallMode: this.ProjIntAutoDimWallMode,
                ProjIntAutoDimWallTypes: this.ProjIntAutoDimWallTypes,
                IntAutoDimViewGroups: this.IntAutoDimViewGroups,
                IntAutoDimWallModes: this.IntAutoDimWallModes.ToList()
            );
        }
    }
    #region OverrideViewDimModesCommand
    /// <summary>
    /// The command is created on first access and cached in the backing field, so every binding
    /// receives the same instance. The parameter goes through Convert.ToInt32, so a string such as
    /// "2" becomes 2, and a null parameter becomes 0.
    /// </summary>
    public System.Windows.Input.ICommand OverrideViewDimModesCommand => this.m_OverrideViewDimModesCommand ?? (this.m_OverrideViewDimModesCommand = new RelayCommand(new Action<object>(o => this.OverrideViewDimModesCommand_Execute(Convert.ToInt32(o))), new Predicate<object>(this.OverrideViewDimModesCommand_CanExecute)));
    private System.Windows.Input.ICommand m_OverrideViewDimModesCommand;
    private Boolean OverrideViewDimModesCommand_CanExecute(object obj) { return true; }
    /// <summary>
    /// Applies to every row selected in dgViews. For example, with a parameter of 2 each selected
    /// row is checked and given the mode whose Value is 2; if no mode has Value 2, the row is
    /// checked but its mode is unchanged. Any negative parameter unchecks the selected rows and
    /// recalculates their inherited mode.
    /// </summary>
    private void OverrideViewDimModesCommand_Execute(Int32 _override)
    {
        Logger.LogDebug($"{nameof(EditIntAutoDimWallOverride)}.{nameof(OverrideViewDimModesCommand_Execute)}");
        // override with and set Open views from combobox or clear
        foreach (ViewModel vm in dgViews.SelectedItems)
        {
            // if from full ComboBox
            if (_override >= 0)
            {
                // check view
                vm.IsChecked = true;

                // update dim mode
                foreach (var am in this.IntAutoDimWallModes)
                {
                    if (am.Value == _override)
                    {
                        vm.IntAutoDimWallMode = am;
                        break;
                    }
                }
            }
            // if from little ComboBox
            else
            {
                // uncheck view
                vm.IsChecked = false;

                // update dim mode
                vm.UpdateWallInstanceDimMode(
                    elem: this.IntAutoDimWallOverride.Elem,
                    ProjIntAutoDimWallMode: this.ProjIntAutoDimWallMode,
                    ProjIntAutoDimWallTypes: this.ProjIntAutoDimWallTypes,
                    IntAutoDimViewGroups: this.IntAutoDimViewGroups,
                    IntAutoDimWallModes: this.IntAutoDimWallModes.ToList()
                );
            }
        }
    }
    #endregion OverrideViewDimModesCommand

    #region ViewCheckedCommand
    /// <summary>
    /// The parameter is cast directly to ViewModel, so the binding must pass the row itself.
    /// </summary>
    public System.Windows.Input.ICommand ViewCheckedCommand => this.m_ViewCheckedCommand ?? (this.m_ViewCheckedCommand = new RelayCommand(new Action<object>(o => this.ViewCheckedCommand_Execute((ViewModel)o)), new Predicate<object>(this.ViewCheckedCommand_CanExecute)));
    private System.Windows.Input.ICommand m_ViewCheckedCommand;
    private Boolean ViewCheckedCommand_CanExecute(object obj) { return true; }
    /// <summary>
    /// `(!vm.IsChecked) ?? false` is true only when IsChecked is exactly false, because negating
    /// null gives null. Newly checked rows and indeterminate rows keep their current mode.
    /// </summary>
    private void ViewCheckedCommand_Execute(ViewModel vm)
    {
        Logger.LogDebug($"{nameof(EditIntAutoDimWallOverride)}.{nameof(ViewCheckedCommand_Execute)}");

        // update dim mode when the view is no longer checked
        if ((!vm.IsChecked) ?? false)
        {
            vm.UpdateWallInstanceDimMode(
                elem: this.IntAutoDimWallOverride.Elem,
                ProjIntAutoDimWallMode: this.ProjIntAutoDimWallMode,
                ProjIntAutoDimWallTypes: this.ProjIntAutoDimWallTypes,
                IntAutoDimViewGroups: this.IntAutoDimViewGroups,
                IntAutoDimWallModes: this.IntAutoDimWallModes.ToList()
            );
        }
    }
    #endregion ViewCheckedCommand

    #region SaveCommand
    public System.Windows.Input.ICommand SaveCommand => this.m_SaveCommand ?? (this.m_SaveCommand = new RelayCommand(new Action<object>(this.SaveCommand_Execute), new Predicate<object>(this.SaveCommand_CanExecute)));
    private System.Windows.Input.ICommand m_SaveCommand;
    /// <summary>
    /// Save is enabled only when the rows are valid and differ from the original. Because WPF
    /// queries CanExecute repeatedly, this is also where IsDirty, IsValid and ErrorMessage are kept
    /// up to date.
    /// </summary>
    private Boolean SaveCommand_CanExecute(object obj)
    {
        // The row test reduces to IsChecked == true with a mode Value below zero. A checked row
        // without a real mode fails validation and stops the scan at the first such row.
        foreach (var vm in this.IntAutoDimWallOverride.Views)
        {
            // can not set row to none
            if ((vm.IsChecked == null || vm.IsChecked == true) && vm.IntAutoDimWallMode.Value < 0 && vm.IsChecked != null)
            {
                this.IsDirty = false;
                this.IsValid = false;
                this.ErrorMessage = "Select Dimension Mode for '" + vm.ViewTypeAndTitle + "'";
                return false;
            }
        }

        // determine is dirty
        var x1 = false;
        // Each edited row is compared with the original row that has the same view id. An edited
        // row with no original counterpart never marks the override dirty.
        foreach (var vm in this.IntAutoDimWallOverride.Views)
        {
            foreach (var vm2 in this.OriginalIntAutoDimWallOverride.Views)
            {
                if (vm.View.Id.Value == vm2.View.Id.Value)
                {
                    // A check-state difference counts only when both sides are non-null, whereas a
                    // mode difference always counts. For example, original false with mode 1
                    // against edited true with mode 1 is dirty, but original null against edited
                    // true with equal modes is not.
                    if ((vm.IsChecked.HasValue && vm2.IsChecked.HasValue && vm.IsChecked != vm2.IsChecked) ||
                        vm.IntAutoDimWallMode.Value != vm2.IntAutoDimWallMode.Value)
                    {
                        x1 = true;
                    }
                    break;
                }
            }
        }
        this.IsDirty = x1;
        this.IsValid = true;
        this.ErrorMessage = "";
        // The return value is the dirty flag itself, so a valid but unchanged override keeps Save
        // disabled.
        return x1;
    }
    /// <summary>
    /// A modal window closes with DialogResult true, and Window_Closing lets it through without
    /// prompting. A modeless window stays open and waiting while Revit saves.
    /// </summary>
    private void SaveCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(EditIntAutoDimWallOverride)}.{nameof(SaveCommand_Execute)}");

        // close dialog
        if (this.IsModalDialog)
        {
            this.DialogResult = true;
            this.Close();
        }
        // wait for revit to save and close
        else
        {
            this.WaitingForRevit = true;
            this.m_Handler.request = EditIntAutoDimWallOverrideRequest.Save;
            this.m_ExEvent.Raise();
        }
    }
    #endregion SaveCommand

    #region CloseCommand
    /// <summary>
    /// The ObjectOpt parameter is cast from the command parameter but not used by the close logic.
    /// </summary>
    public System.Windows.Input.ICommand CloseCommand => this.m_CloseCommand ?? (this.m_CloseCommand = new RelayCommand(new Action<object>(o => this.CloseCommand_Execute((ObjectOpt)o)), new Predicate<object>(this.CloseCommand_CanExecute)));
    private System.Windows.Input.ICommand m_CloseCommand;
    private Boolean CloseCommand_CanExecute(object obj) { return true; }
    /// <summary>
    /// A modal window closes with DialogResult false and never prompts. A modeless window goes
    /// through SaveAndClose, so unsaved valid changes trigger the save question.
    /// </summary>
    private void CloseCommand_Execute(ObjectOpt oo)
    {
        Logger.LogDebug($"{nameof(EditIntAutoDimWallOverride)}.{nameof(CloseCommand_Execute)}");

        // close dialog
        if (this.IsModalDialog)
        {
            this.DialogResult = false;
            this.Close();
        }
        // wait for revit to close
        else
        {
            this.SaveAndClose();
        }
    }
    #endregion CloseCommand
    #endregion
}
