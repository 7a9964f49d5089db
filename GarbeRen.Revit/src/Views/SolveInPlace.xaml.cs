/*
 * A WPF dialog for a Revit document lets the user pick a solve geometry mode, the solve views it
 * covers, and project files, which are filtered by the current option selections. The constructor
 * reads saved mode flags from a per-user file derived from the document's spec file, loads view
 * lists through RefreshViewSettings, and binds the window to itself. OkCommand_CanExecute runs
 * whenever the command is queried: it copies the checked radio button into the four mode flags and
 * IsSelViewsChecked, and validates them through ErrorMessage. OkCommand_Execute then fixes
 * SelSolveViews through SaveViewSettings, persists settings and closes with isCanceled false.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.My;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Xml;
using System.Xml.Linq;

namespace GarbeRen.Revit.Views
{
  public partial class SolveInPlace : Window
  {
    /// <summary>
    /// Spec file path resolved from the document in the constructor; RefreshViewSettings reads view
    /// groups from it and it is handed to ucSelOpts.
    /// </summary>
    public string lspecFile;
    /// <summary>
    /// Revit document whose active view is compared against the solve and elevation view lists.
    /// </summary>
    public Document doc;
    /// <summary>
    /// Set true as the constructor's last step and cleared only by OkCommand_Execute, so it is
    /// still true after Cancel or any other way of closing the window.
    /// </summary>
    public bool isCanceled;
    /// <summary>
    /// These dependency properties back the bindable state; none registers metadata, so value-type
    /// properties start at their type default (false or 0) and reference types start null until
    /// assigned.
    /// </summary>
    public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register(nameof (ErrorMessage), typeof (string), typeof (SolveInPlace));
    public static readonly DependencyProperty ShowProjectFilesProperty = DependencyProperty.Register(nameof (ShowProjectFiles), typeof (bool), typeof (SolveInPlace));
    public static readonly DependencyProperty ThreeDActiveViewProperty = DependencyProperty.Register(nameof (ThreeDActiveView), typeof (bool), typeof (SolveInPlace));
    public static readonly DependencyProperty ThreeDSelViewsProperty = DependencyProperty.Register(nameof (ThreeDSelViews), typeof (bool), typeof (SolveInPlace));
    public static readonly DependencyProperty ThreeDProperty = DependencyProperty.Register(nameof (ThreeD), typeof (bool), typeof (SolveInPlace));
    public static readonly DependencyProperty ThreeDAndPlansProperty = DependencyProperty.Register(nameof (ThreeDAndPlans), typeof (bool), typeof (SolveInPlace));
    public static readonly DependencyProperty SelViewsProperty = DependencyProperty.Register(nameof (SelViews), typeof (bool), typeof (SolveInPlace));
    public static readonly DependencyProperty ActiveViewProperty = DependencyProperty.Register(nameof (ActiveView), typeof (bool), typeof (SolveInPlace));
    public static readonly DependencyProperty EverythingProperty = DependencyProperty.Register(nameof (Everything), typeof (bool), typeof (SolveInPlace));
    /// <summary>
    /// OkCommand_CanExecute sets this to 0 for the selected-views mode and to 2 for every other
    /// mode.
    /// </summary>
    public static readonly DependencyProperty IsSelViewsCheckedProperty = DependencyProperty.Register(nameof (IsSelViewsChecked), typeof (byte), typeof (SolveInPlace));
    public static readonly DependencyProperty MirrorProperty = DependencyProperty.Register(nameof (Mirror), typeof (bool), typeof (SolveInPlace));
    public static readonly DependencyProperty ExecuteRoutinesProperty = DependencyProperty.Register(nameof (ExecuteRoutines), typeof (bool), typeof (SolveInPlace));
    public static readonly DependencyProperty IsPreviewSolveProperty = DependencyProperty.Register(nameof (IsPreviewSolve), typeof (bool), typeof (SolveInPlace));
    public static readonly DependencyProperty ProjectFilesProperty = DependencyProperty.Register(nameof (ProjectFiles), typeof (ObservableCollection<RevitProjectFile>), typeof (SolveInPlace));
    public static readonly DependencyProperty SelOptsControlProperty = DependencyProperty.Register(nameof (SelOptsControl), typeof (ucSelectOptions), typeof (SolveInPlace));
    public static DependencyProperty ColorsProperty = DependencyProperty.Register("Brushes", typeof (ObservableCollection<SolidColorBrushModel>), typeof (SolveInPlace));
    public static DependencyProperty LightColorsProperty = DependencyProperty.Register("LightColors", typeof (ObservableCollection<SolidColorBrushModel>), typeof (SolveInPlace));
    public static DependencyProperty DarkColorsProperty = DependencyProperty.Register("DarkColors", typeof (ObservableCollection<SolidColorBrushModel>), typeof (SolveInPlace));
    public static DependencyProperty MyCanvasColorProperty = DependencyProperty.Register("MyCanvasColor", typeof (SolidColorBrushModel), typeof (SolveInPlace));
    public static DependencyProperty MyCutLineColorProperty = DependencyProperty.Register("MyCutLineColor", typeof (SolidColorBrushModel), typeof (SolveInPlace));
    public static readonly DependencyProperty SolveViewGroupsProperty = DependencyProperty.Register(nameof (SolveViewGroups), typeof (ObservableCollection<ViewGroup>), typeof (SolveInPlace));
    public static readonly DependencyProperty SolveViewsProperty = DependencyProperty.Register(nameof (SolveViews), typeof (ObservableCollection<ViewModel>), typeof (SolveInPlace));
    /// <summary>
    /// Filled by OkCommand_CanExecute in selected-views mode and recomputed by SaveViewSettings;
    /// null when neither multi-view mode is active.
    /// </summary>
    public static readonly DependencyProperty SelSolveViewsProperty = DependencyProperty.Register(nameof (SelSolveViews), typeof (List<ViewModel>), typeof (SolveInPlace));
    public static readonly DependencyProperty SolveElevationViewGroupsProperty = DependencyProperty.Register(nameof (SolveElevationViewGroups), typeof (ObservableCollection<ViewGroup>), typeof (SolveInPlace));
    public static readonly DependencyProperty SolveElevationViewsProperty = DependencyProperty.Register(nameof (SolveElevationViews), typeof (List<ViewModel>), typeof (SolveInPlace));
    public static readonly DependencyProperty SelSolveElevationViewsProperty = DependencyProperty.Register(nameof (SelSolveElevationViews), typeof (List<ViewModel>), typeof (SolveInPlace));
    /// <summary>
    /// RefreshViewSettings builds this with the same arguments as SolveViewGroups, but as a
    /// separate collection instance.
    /// </summary>
    public static readonly DependencyProperty OriginalSolveViewGroupsProperty = DependencyProperty.Register(nameof (OriginalSolveViewGroups), typeof (ObservableCollection<ViewGroup>), typeof (SolveInPlace));
    public static readonly DependencyProperty OriginalElevationSolveViewGroupsProperty = DependencyProperty.Register(nameof (OriginalElevationSolveViewGroups), typeof (ObservableCollection<ViewGroup>), typeof (SolveInPlace));
    public static readonly DependencyProperty ThreeDAndSelToolTipProperty = DependencyProperty.Register(nameof (ThreeDAndSelToolTip), typeof (string), typeof (SolveInPlace));
    public static readonly DependencyProperty ThreeDAnd2DPlansProperty = DependencyProperty.Register(nameof (ThreeDAnd2DPlans), typeof (string), typeof (SolveInPlace));
    public static readonly DependencyProperty IsDisableMultipleViewsPreviewProperty = DependencyProperty.Register(nameof (IsDisableMultipleViewsPreview), typeof (bool), typeof (SolveInPlace));

    public string ErrorMessage
    {
      get => Conversions.ToString(this.GetValue(SolveInPlace.ErrorMessageProperty));
      set => this.SetValue(SolveInPlace.ErrorMessageProperty, value);
    }

    /// <summary>
    /// Like the other bool wrappers, this reads the stored value and returns false until it is
    /// first set, because the registration gives no default.
    /// </summary>
    public bool ShowProjectFiles
    {
      get => Conversions.ToBoolean(this.GetValue(SolveInPlace.ShowProjectFilesProperty));
      set => this.SetValue(SolveInPlace.ShowProjectFilesProperty, value);
    }

    public bool ThreeDActiveView
    {
      get => Conversions.ToBoolean(this.GetValue(SolveInPlace.ThreeDActiveViewProperty));
      set => this.SetValue(SolveInPlace.ThreeDActiveViewProperty, value);
    }

    public bool ThreeDSelViews
    {
      get => Conversions.ToBoolean(this.GetValue(SolveInPlace.ThreeDSelViewsProperty));
      set => this.SetValue(SolveInPlace.ThreeDSelViewsProperty, value);
    }

    public bool ThreeD
    {
      get => Conversions.ToBoolean(this.GetValue(SolveInPlace.ThreeDProperty));
      set => this.SetValue(SolveInPlace.ThreeDProperty, value);
    }

    public bool ThreeDAndPlans
    {
      get => Conversions.ToBoolean(this.GetValue(SolveInPlace.ThreeDAndPlansProperty));
      set => this.SetValue(SolveInPlace.ThreeDAndPlansProperty, value);
    }

    public bool SelViews
    {
      get => Conversions.ToBoolean(this.GetValue(SolveInPlace.SelViewsProperty));
      set => this.SetValue(SolveInPlace.SelViewsProperty, value);
    }

    public bool ActiveView
    {
      get => Conversions.ToBoolean(this.GetValue(SolveInPlace.ActiveViewProperty));
      set => this.SetValue(SolveInPlace.ActiveViewProperty, value);
    }

    public bool Everything
    {
      get => Conversions.ToBoolean(this.GetValue(SolveInPlace.EverythingProperty));
      set => this.SetValue(SolveInPlace.EverythingProperty, value);
    }

    /// <summary>
    /// Reads 0 until OkCommand_CanExecute assigns 0 or 2.
    /// </summary>
    public byte IsSelViewsChecked
    {
      get => Conversions.ToByte(this.GetValue(SolveInPlace.IsSelViewsCheckedProperty));
      set => this.SetValue(SolveInPlace.IsSelViewsCheckedProperty, value);
    }

    public bool Mirror
    {
      get => Conversions.ToBoolean(this.GetValue(SolveInPlace.MirrorProperty));
      set => this.SetValue(SolveInPlace.MirrorProperty, value);
    }

    public bool ExecuteRoutines
    {
      get => Conversions.ToBoolean(this.GetValue(SolveInPlace.ExecuteRoutinesProperty));
      set => this.SetValue(SolveInPlace.ExecuteRoutinesProperty, value);
    }

    public bool IsPreviewSolve
    {
      get => Conversions.ToBoolean(this.GetValue(SolveInPlace.IsPreviewSolveProperty));
      set => this.SetValue(SolveInPlace.IsPreviewSolveProperty, value);
    }

    public ObservableCollection<RevitProjectFile> ProjectFiles
    {
      get
      {
        return (ObservableCollection<RevitProjectFile>) this.GetValue(SolveInPlace.ProjectFilesProperty);
      }
      set => this.SetValue(SolveInPlace.ProjectFilesProperty, value);
    }

    public ucSelectOptions SelOptsControl
    {
      get => (ucSelectOptions) this.GetValue(SolveInPlace.SelOptsControlProperty);
      set => this.SetValue(SolveInPlace.SelOptsControlProperty, value);
    }

    public ObservableCollection<SolidColorBrushModel> Colors
    {
      get
      {
        return (ObservableCollection<SolidColorBrushModel>) this.GetValue(SolveInPlace.ColorsProperty);
      }
      set => this.SetValue(SolveInPlace.ColorsProperty, value);
    }

    public ObservableCollection<SolidColorBrushModel> LightColors
    {
      get
      {
        return (ObservableCollection<SolidColorBrushModel>) this.GetValue(SolveInPlace.LightColorsProperty);
      }
      set => this.SetValue(SolveInPlace.LightColorsProperty, value);
    }

    public ObservableCollection<SolidColorBrushModel> DarkColors
    {
      get
      {
        return (ObservableCollection<SolidColorBrushModel>) this.GetValue(SolveInPlace.DarkColorsProperty);
      }
      set => this.SetValue(SolveInPlace.DarkColorsProperty, value);
    }

    public SolidColorBrushModel MyCanvasColor
    {
      get
      {
        return (SolidColorBrushModel) this.GetValue(SolveInPlace.MyCanvasColorProperty);
      }
      set => this.SetValue(SolveInPlace.MyCanvasColorProperty, value);
    }

    public SolidColorBrushModel MyCutLineColor
    {
      get
      {
        return (SolidColorBrushModel) this.GetValue(SolveInPlace.MyCutLineColorProperty);
      }
      set => this.SetValue(SolveInPlace.MyCutLineColorProperty, value);
    }

    public ObservableCollection<ViewGroup> SolveViewGroups
    {
      get
      {
        return (ObservableCollection<ViewGroup>) this.GetValue(SolveInPlace.SolveViewGroupsProperty);
      }
      set => this.SetValue(SolveInPlace.SolveViewGroupsProperty, value);
    }

    public ObservableCollection<ViewModel> SolveViews
    {
      get
      {
        return (ObservableCollection<ViewModel>) this.GetValue(SolveInPlace.SolveViewsProperty);
      }
      set => this.SetValue(SolveInPlace.SolveViewsProperty, value);
    }

    public List<ViewModel> SelSolveViews
    {
      get => (List<ViewModel>) this.GetValue(SolveInPlace.SelSolveViewsProperty);
      set => this.SetValue(SolveInPlace.SelSolveViewsProperty, value);
    }

    public ObservableCollection<ViewGroup> SolveElevationViewGroups
    {
      get
      {
        return (ObservableCollection<ViewGroup>) this.GetValue(SolveInPlace.SolveElevationViewGroupsProperty);
      }
      set => this.SetValue(SolveInPlace.SolveElevationViewGroupsProperty, value);
    }

    public List<ViewModel> SolveElevationViews
    {
      get
      {
        return (List<ViewModel>) this.GetValue(SolveInPlace.SolveElevationViewsProperty);
      }
      set => this.SetValue(SolveInPlace.SolveElevationViewsProperty, value);
    }

    public List<ViewModel> SelSolveElevationViews
    {
      get => (List<ViewModel>) this.GetValue(SolveInPlace.SelSolveElevationViewsProperty);
      set => this.SetValue(SolveInPlace.SelSolveElevationViewsProperty, value);
    }

    public ObservableCollection<ViewGroup> OriginalSolveViewGroups
    {
      get
      {
        return (ObservableCollection<ViewGroup>) this.GetValue(SolveInPlace.OriginalSolveViewGroupsProperty);
      }
      set => this.SetValue(SolveInPlace.OriginalSolveViewGroupsProperty, value);
    }

    public ObservableCollection<ViewGroup> OriginalElevationSolveViewGroups
    {
      get
      {
        return (ObservableCollection<ViewGroup>) this.GetValue(SolveInPlace.OriginalElevationSolveViewGroupsProperty);
      }
      set
      {
        this.SetValue(SolveInPlace.OriginalElevationSolveViewGroupsProperty, value);
      }
    }

    public string ThreeDAndSelToolTip
    {
      get => Conversions.ToString(this.GetValue(SolveInPlace.ThreeDAndSelToolTipProperty));
      set => this.SetValue(SolveInPlace.ThreeDAndSelToolTipProperty, value);
    }

    public string ThreeDAnd2DPlans
    {
      get => Conversions.ToString(this.GetValue(SolveInPlace.ThreeDAnd2DPlansProperty));
      set => this.SetValue(SolveInPlace.ThreeDAnd2DPlansProperty, value);
    }

    public bool IsDisableMultipleViewsPreview
    {
      get
      {
        return Conversions.ToBoolean(this.GetValue(SolveInPlace.IsDisableMultipleViewsPreviewProperty));
      }
      set => this.SetValue(SolveInPlace.IsDisableMultipleViewsPreviewProperty, value);
    }

    /// <summary>
    /// Forwards the mirror click to the option-selection control and logs it; the Mirror flag
    /// itself is read later in ucSelOpts_OptionSelectionsChanged.
    /// </summary>
    private void Mirror_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof (SolveInPlace)}.{nameof (Mirror_Click)}");
      this.ucSelOpts.Mirror_Click(RuntimeHelpers.GetObjectValue(sender), e);
    }

    /// <summary>
    /// Recomputes which project files can be chosen. It gathers the selected options of every
    /// option group, then re-evaluates each file. Example: an existing file with an empty Rule
    /// becomes enabled; one whose solved or central file is open becomes disabled whatever its
    /// rule; otherwise its Rule decides via OptionRule.SolveRule.
    /// </summary>
    private void ucSelOpts_OptionSelectionsChanged(object sender, EventArgs e)
    {
      Logger.LogDebug($"{nameof (SolveInPlace)}.{nameof (ucSelOpts_OptionSelectionsChanged)}");
      List<OptSel> optSelList = new List<OptSel>();
      foreach (OptGroup optGroup in this.ucSelOpts.OptGroups)
      {
        foreach (OptSel optSel in optGroup.GetSelOpts(false))
          optSelList.Add(optSel);
      }
      // ALWAYS is appended on every call, so it is in the list a rule sees whatever the user
      // picked; MIRROR is added only while Mirror is on.
      optSelList.Add(new OptSel("ALWAYS", "", false));
      if (this.Mirror)
        optSelList.Add(new OptSel("MIRROR", "", false));
      foreach (RevitProjectFile current in this.ProjectFiles)
      {
        // A file that does not exist keeps whatever IsEnabled it already had.
        if (current.FileExists)
        {
          if (!current.IsSolvedFileOpen)
          {
            if (!current.IsCentralFileOpen)
            {
              if (string.IsNullOrEmpty(current.Rule))
                current.IsEnabled = true;
              else
                current.IsEnabled = OptionRule.SolveRule(optSelList, current.Rule);
            }
            else
              current.IsEnabled = false;
          }
          else
            current.IsEnabled = false;
        }
        // This runs for every file, existing or not, so a disabled file can never stay checked.
        if (!current.IsEnabled)
          current.IsChecked = false;
      }
    }

    /// <summary>
    /// The getter builds a new RelayCommand on every read, pairing OkCommand_Execute with the
    /// validation below.
    /// </summary>
    public ICommand OkCommand => new RelayCommand(new Action<object>(this.OkCommand_Execute), new Predicate<object>(this.OkCommand_CanExecute));

    /// <summary>
    /// Validation with side effects. The first checked radio button, tested in this order, sets the
    /// four mode flags so exactly one is true, and sets IsSelViewsChecked. It returns true only
    /// when that mode's preconditions hold; otherwise it returns false with a reason in
    /// ErrorMessage.
    /// </summary>
    private bool OkCommand_CanExecute(object obj)
    {
      if (this.rdbtn3DAnd2D.IsChecked.GetValueOrDefault())
      {
        this.ThreeD = false;
        this.ThreeDActiveView = true;
        this.ThreeDSelViews = false;
        this.ThreeDAndPlans = false;
        this.IsSelViewsChecked = (byte) 2;
        // IsSolveView fails when the active view is not among SolveViews. It also disables
        // rdbtn3DAnd2D, and nothing in this class re-enables it.
        if (!this.IsSolveView(this.doc, this.SolveViews))
          return false;
        // The active view may be in SolveViews and still be rejected here if its ElementId matches
        // one of the elevation views.
        foreach (ViewModel elevationView in this.SolveElevationViews)
        {
          if (elevationView.View.Id == this.doc.ActiveView.Id)
          {
            this.ErrorMessage = "Elevations are not available with this command";
            return false;
          }
        }
        this.ErrorMessage = "";
        return true;
      }
      if (this.rdbtn3D.IsChecked.GetValueOrDefault())
      {
        this.ThreeD = true;
        this.ThreeDActiveView = false;
        this.ThreeDSelViews = false;
        this.ThreeDAndPlans = false;
        this.IsSelViewsChecked = (byte) 2;
        this.ErrorMessage = "";
        return true;
      }
      if (this.rdbtn3DAndSel.IsChecked.GetValueOrDefault())
      {
        this.ThreeD = false;
        this.ThreeDActiveView = false;
        this.ThreeDSelViews = true;
        this.ThreeDAndPlans = false;
        this.IsSelViewsChecked = (byte) 0;
        // Only views whose nullable IsChecked is true count. With three views and none ticked, the
        // count is 0 and the user is asked to select a view.
        this.SelSolveViews = this.SolveViews.Where(vm => vm.IsChecked.GetValueOrDefault()).ToList();
        if (this.SelSolveViews != null)
        {
          if (this.SelSolveViews.Count == 0)
          {
            this.ErrorMessage = "Please select a view(s)";
            return false;
          }
          this.ErrorMessage = "";
          return true;
        }
      }
      else if (this.rdbtn3DAnd2DPlans.IsChecked.GetValueOrDefault())
      {
        this.ThreeD = false;
        this.ThreeDActiveView = false;
        this.ThreeDSelViews = false;
        this.ThreeDAndPlans = true;
        this.IsSelViewsChecked = (byte) 2;
        this.ErrorMessage = "";
        return true;
      }
      // With no radio button checked, the flags keep their previous values, so the message appears
      // only if all four are already false; either way OK is not allowed.
      if (!this.ThreeD && !this.ThreeDActiveView && !this.ThreeDSelViews && !this.ThreeDAndPlans)
        this.ErrorMessage = "Please select a solve geometry option.";
      return false;
    }

    /// <summary>
    /// DialogResult is set before Close; in WPF this assignment requires the window to have been
    /// opened with ShowDialog. SaveViewSettings relies on the mode flags that the last CanExecute
    /// pass set.
    /// </summary>
    private void OkCommand_Execute(object obj)
    {
      Logger.LogDebug($"{nameof (SolveInPlace)}.{nameof (OkCommand_Execute)}");
      this.DialogResult = new bool?(true);
      this.isCanceled = false;
      this.SaveViewSettings();
      // Persists the application settings after SelSolveViews has been fixed.
      MySettingsProperty.Settings.Save();
      this.Close();
    }

    public ICommand CancelCommand
    {
      get
      {
        return new RelayCommand(new Action<object>(this.CancelCommand_Execute), new Predicate<object>(this.CancelCommand_CanExecute));
      }
    }

    private bool CancelCommand_CanExecute(object obj) => true;

    /// <summary>
    /// Closes without touching DialogResult or isCanceled, so callers see isCanceled still true.
    /// </summary>
    private void CancelCommand_Execute(object obj)
    {
      Logger.LogDebug($"{nameof (SolveInPlace)}.{nameof (CancelCommand_Execute)}");
      this.Close();
    }

    public ICommand CheckAllProjectFilesCommand
    {
      get
      {
        return new RelayCommand(new Action<object>(this.CheckAllProjectFilesCommand_Execute), new Predicate<object>(this.CheckAllProjectFilesCommand_CanExecute));
      }
    }

    private bool CheckAllProjectFilesCommand_CanExecute(object obj) => true;

    /// <summary>
    /// Only files that ucSelOpts_OptionSelectionsChanged left enabled are checked; disabled ones
    /// stay unchecked.
    /// </summary>
    private void CheckAllProjectFilesCommand_Execute(object obj)
    {
      Logger.LogDebug($"{nameof (SolveInPlace)}.{nameof (CheckAllProjectFilesCommand_Execute)}");
      foreach (RevitProjectFile current in this.ProjectFiles)
      {
        if (current.IsEnabled)
          current.IsChecked = true;
      }
    }

    public ICommand UncheckAllProjectFilesCommand
    {
      get
      {
        return new RelayCommand(new Action<object>(this.UncheckAllProjectFilesCommand_Execute), new Predicate<object>(this.UncheckAllProjectFilesCommand_CanExecute));
      }
    }

    private bool UncheckAllProjectFilesCommand_CanExecute(object obj) => true;

    /// <summary>
    /// Unchecks every file, enabled or not.
    /// </summary>
    private void UncheckAllProjectFilesCommand_Execute(object obj)
    {
      Logger.LogDebug($"{nameof (SolveInPlace)}.{nameof (UncheckAllProjectFilesCommand_Execute)}");
      foreach (RevitProjectFile current in this.ProjectFiles)
        current.IsChecked = false;
    }

    /// <summary>
    /// Rebuilds the view lists from the spec file and the document. Elevation views and the view
    /// groups come from solve views fetched with true, while SolveViews is refetched with false.
    /// The active view is pre-checked in SolveViews. Properties are assigned in order, so if a call
    /// throws midway the earlier ones hold new data and the later ones keep their previous values.
    /// </summary>
    public void RefreshViewSettings()
    {
      Logger.LogDebug($"{nameof (SolveInPlace)}.{nameof (RefreshViewSettings)}");
      try
      {
        XDocument xdoc = GarbeRenXml.garbeRenXmlService.GetXdoc(this.lspecFile);
        List<ViewModel> solveViews = SettingTools.GetSolveViews(this.doc, true);
        List<ViewModel> solveElevationViews = SettingTools.GetSolveElevationViews(this.doc, true);
        this.SolveElevationViews = solveElevationViews;
        this.OriginalSolveViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xdoc, this.doc, ViewGroupType.SolveViews, solveViews, null, true));
        this.SolveViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xdoc, this.doc, ViewGroupType.SolveViews, solveViews, null, true));
        this.SolveViews = new ObservableCollection<ViewModel>(SettingTools.GetSolveViews(this.doc, false));
        foreach (ViewModel current in this.SolveViews)
        {
          // Matching is by the numeric value of the active view's ElementId, so only the entry for
          // the current view starts checked.
          if (current.ViewId == this.doc.ActiveView.Id.Value)
            current.IsChecked = new bool?(true);
        }
      }
      catch (FileNotFoundException e)
      {
        // File-missing, I/O, access and XML parse failures all go to the same XML error handler
        // with the operation "read".
        Logger.HandleXmlFileError(this.lspecFile, "read", e);
      }
      catch (IOException e)
      {
        Logger.HandleXmlFileError(this.lspecFile, "read", e);
      }
      catch (UnauthorizedAccessException e)
      {
        Logger.HandleXmlFileError(this.lspecFile, "read", e);
      }
      catch (XmlException e)
      {
        Logger.HandleXmlFileError(this.lspecFile, "read", e);
      }
      catch (Exception exception)
      {
        // Any other failure is logged as a warning and reported in an error dialog rather than
        // thrown out of the constructor or caller.
        Logger.LogWarning($"Unexpected error in {nameof (SolveInPlace)}.{nameof (RefreshViewSettings)}: {exception.Message}");
        Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading view settings");
      }
    }

    /// <summary>
    /// Turns the mode flags into the final view list. Example: with views A, B and C and only B
    /// ticked, selected-views mode yields [B], 3D-and-plans yields [A, B, C], and any other mode
    /// yields null.
    /// </summary>
    public void SaveViewSettings()
    {
      Logger.LogDebug($"{nameof (SolveInPlace)}.{nameof (SaveViewSettings)}");
      if (this.ThreeDSelViews)
        this.SelSolveViews = this.SolveViews.Where(vm => vm.IsChecked.GetValueOrDefault()).ToList();
      else if (this.ThreeDAndPlans)
        this.SelSolveViews = this.SolveViews.ToList();
      else
        this.SelSolveViews = null;
    }

    /// <summary>
    /// The SolveViews parameter shadows the property of the same name. On failure the method also
    /// disables the 3D-and-active-view radio button and overwrites ErrorMessage, so callers get the
    /// side effects even when they ignore the result.
    /// </summary>
    public bool IsSolveView(Document doc, ObservableCollection<ViewModel> SolveViews)
    {
      bool flag = SolveViews.Any(v => v.View.Id == doc.ActiveView.Id);
      if (flag)
        return true;
      this.rdbtn3DAnd2D.IsEnabled = false;
      this.ErrorMessage = "Active view is not a solve view. To solve annotations on this view please add this as a solve view.";
      return false;
    }

    /// <summary>
    /// InitializeComponent runs first so that named controls such as ucSelOpts and the radio
    /// buttons exist before they are used. _NumErrors only shapes the initial warning text.
    /// </summary>
    public SolveInPlace(Document _doc, int _NumErrors)
    {
      this.InitializeComponent();
      this.doc = _doc;
      this.ProjectFiles = new ObservableCollection<RevitProjectFile>();
      this.lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.doc);
      // The four mode flags come from a user-level file derived from the spec file path, not from
      // the spec file itself.
      string lspecFileUser = GarbeRenDefaults.GetLspecfileUser(this.lspecFile);
      this.ThreeD = GarbeRenXml.GetUserScopeBoxPreview3DOnlySel(lspecFileUser);
      this.ThreeDActiveView = GarbeRenXml.GetUserScopeBoxPreview3DActiveSel(lspecFileUser);
      this.ThreeDSelViews = GarbeRenXml.GetUserScopeBoxPreview3DSelectedSel(lspecFileUser);
      this.ThreeDAndPlans = GarbeRenXml.GetUserScopeBoxPreview3DAllPlansSel(lspecFileUser);
      if (_NumErrors > 0)
      {
        // Example: _NumErrors of 3 gives "Warning: (3) option rule errors found in project.". A
        // later IsSolveView failure replaces this text.
        this.ErrorMessage = "Warning: (" + Conversions.ToString(_NumErrors) + ") option rule errors found in project.";
      }
      else
      {
        ErrorMessage = "";
      }
      // The option control gets the spec file before SelOptsControl is assigned and its platform
      // is set.
      this.ucSelOpts.lspecFile = this.lspecFile;
      this.SelOptsControl = this.ucSelOpts;
      this.SelOptsControl.Platform = GarbeRenPlatform.Revit;
      // Empty collections are assigned before RefreshViewSettings, so the lists are non-null even
      // if loading fails.
      this.SolveViewGroups = new ObservableCollection<ViewGroup>();
      this.SolveViews = new ObservableCollection<ViewModel>();
      this.SolveElevationViewGroups = new ObservableCollection<ViewGroup>();
      this.SolveElevationViews = new List<ViewModel>();
      this.RefreshViewSettings();
      // The result is discarded; the call is made for its effect of disabling the
      // 3D-and-active-view choice and setting the message when the active view is not a solve
      // view.
      this.IsSolveView(this.doc, this.SolveViews);
      this.ThreeDAndSelToolTip = "This option is not available for multiple views.";
      this.ThreeDAnd2DPlans = "This option is not available for multiple views.";
      this.IsDisableMultipleViewsPreview = true;
      // The multi-view modes are shown as unavailable (IsDisableMultipleViewsPreview is true), so
      // a saved selected-views or plans preference is reset to the plain 3D mode.
      if (this.ThreeDSelViews || this.ThreeDAndPlans)
      {
        this.ThreeDSelViews = false;
        this.ThreeDAndPlans = false;
        this.ThreeD = true;
      }
      // The DataContext is set after every bound property has a value, so bindings start from the
      // loaded state.
      this.DataContext = this;
      this.isCanceled = true;
    }
  }
}
