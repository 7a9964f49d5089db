/*
 * Hosts the dialog that picks how an in-place solve runs against the active Revit document: which
 * geometry option (3D only, 3D plus the active view, 3D plus checked views, or 3D plus all plans),
 * which project files are enabled, and which option selections apply. The constructor reads the
 * user's saved preview choices, loads the solve and elevation view lists through
 * RefreshViewSettings, and binds the window to itself. Every checkbox and radio button is backed
 * by a dependency property on the window. OkCommand_CanExecute reads the radio buttons and copies
 * the choice into the ThreeD flags. OkCommand_Execute then calls SaveViewSettings, which turns
 * those flags into SelSolveViews for the caller to read after the dialog closes.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Xml;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated()]
    public partial class SolveInPlace : Window
    {

        /// <summary>
        /// Path of the settings XML resolved from the document. RefreshViewSettings reads it, it is
        /// passed to the options control, and error handlers report it.
        /// </summary>
        public string lspecFile;
        public Autodesk.Revit.DB.Document doc;
        /// <summary>
        /// Stays true from construction until OkCommand_Execute clears it, so closing by Cancel or
        /// by the window frame both read as canceled.
        /// </summary>
        public bool isCanceled;
        /// <summary>
        /// A positive _NumErrors produces a warning in ErrorMessage. Views are loaded before
        /// IsSolveView runs, so the active-view check sees the refreshed list.
        /// </summary>
        public SolveInPlace(Autodesk.Revit.DB.Document _doc, int _NumErrors)
        {
            InitializeComponent();
            doc = _doc;
            ProjectFiles = new ObservableCollection<RevitProjectFile>();
            // The user-level file path is derived from the document's settings file, and the four
            // preview choices below are read from that user file.
            lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            var lspecfileUser = GarbeRenDefaults.GetLspecfileUser(lspecFile);
            ThreeD = GarbeRenXml.GetUserScopeBoxPreview3DOnlySel(lspecfileUser);
            ThreeDActiveView = GarbeRenXml.GetUserScopeBoxPreview3DActiveSel(lspecfileUser);
            ThreeDSelViews = GarbeRenXml.GetUserScopeBoxPreview3DSelectedSel(lspecfileUser);
            ThreeDAndPlans = GarbeRenXml.GetUserScopeBoxPreview3DAllPlansSel(lspecfileUser);
            // Example: _NumErrors of 3 gives "Warning: (3) option rule errors found in project.";
            // zero or a negative count gives an empty message.
            if (_NumErrors > 0)
            {
                ErrorMessage = "Warning: (" + Conversions.ToString(_NumErrors) + ") option rule errors found in project.";
            }
            else
            {
                ErrorMessage = "";
            }

            // The options control gets the same settings file before it is exposed through
            // SelOptsControl for binding.
            ucSelOpts.lspecFile = lspecFile;
            SelOptsControl = ucSelOpts;
            SelOptsControl.Platform = GarbeRenPlatform.Revit;
            // These empty collections are in place so the bindings have values even if
            // RefreshViewSettings fails and catches its exception before replacing them.
            SolveViewGroups = new ObservableCollection<ViewGroup>();
            SolveViews = new ObservableCollection<ViewModel>();
            SolveElevationViewGroups = new ObservableCollection<ViewGroup>();
            SolveElevationViews = new List<ViewModel>();

            // On success this replaces SolveViews, SolveViewGroups and SolveElevationViews with
            // lists built from the document and the settings file.
            RefreshViewSettings();

            // The result is ignored here; the call is made for its side effects. When the active
            // view is not a solve view, it disables the 3D-plus-active-view radio button and
            // overwrites any rule-error warning set above.
            IsSolveView(doc, SolveViews);

            // Both tooltip texts and the disable flag are fixed here; the multi-view preview
            // choices are always reported as unavailable in this dialog.
            ThreeDAndSelToolTip = "This option is not available for multiple views.";
            ThreeDAnd2DPlans = "This option is not available for multiple views.";
            IsDisableMultipleViewsPreview = true;

            // A saved choice of selected views or all plans cannot be used here, so it falls back
            // to 3D only. ThreeDActiveView keeps its saved value.
            if(ThreeDSelViews|| ThreeDAndPlans)
            {
                ThreeDSelViews = false;
                ThreeDAndPlans = false;
                ThreeD = true;
            }
            
            // DataContext is set last, after every bound property has its starting value.
            DataContext = this;
            isCanceled = true;
        }
        /// <summary>
        /// These registrations pass no metadata, so each unset property reads as its type's
        /// default: false for bools, 0 for the byte and null for collections.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(SolveInPlace));

        public static readonly DependencyProperty ShowProjectFilesProperty = DependencyProperty.Register("ShowProjectFiles", typeof(bool), typeof(SolveInPlace));

        public static readonly DependencyProperty ThreeDActiveViewProperty = DependencyProperty.Register("ThreeDActiveView", typeof(bool), typeof(SolveInPlace));

        public static readonly DependencyProperty ThreeDSelViewsProperty = DependencyProperty.Register("ThreeDSelViews", typeof(bool), typeof(SolveInPlace));

        public static readonly DependencyProperty ThreeDProperty = DependencyProperty.Register("ThreeD", typeof(bool), typeof(SolveInPlace));

        public static readonly DependencyProperty ThreeDAndPlansProperty = DependencyProperty.Register("ThreeDAndPlans", typeof(bool), typeof(SolveInPlace));



        public static readonly DependencyProperty SelViewsProperty = DependencyProperty.Register("SelViews", typeof(bool), typeof(SolveInPlace));

        public static readonly DependencyProperty ActiveViewProperty = DependencyProperty.Register("ActiveView", typeof(bool), typeof(SolveInPlace));

        public static readonly DependencyProperty EverythingProperty = DependencyProperty.Register("Everything", typeof(bool), typeof(SolveInPlace));

        /// <summary>
        /// Held as a byte rather than a bool. OkCommand_CanExecute sets it to 0 for the
        /// checked-views choice and to 2 for the other three choices.
        /// </summary>
        public static readonly DependencyProperty IsSelViewsCheckedProperty = DependencyProperty.Register("IsSelViewsChecked", typeof(byte), typeof(SolveInPlace));

        public static readonly DependencyProperty MirrorProperty = DependencyProperty.Register(nameof(Mirror), typeof(bool), typeof(SolveInPlace));

        public static readonly DependencyProperty ExecuteRoutinesProperty = DependencyProperty.Register(nameof(ExecuteRoutines), typeof(bool), typeof(SolveInPlace));

        public static readonly DependencyProperty IsPreviewSolveProperty = DependencyProperty.Register(nameof(IsPreviewSolve), typeof(bool), typeof(SolveInPlace));

        public static readonly DependencyProperty ProjectFilesProperty = DependencyProperty.Register("ProjectFiles", typeof(ObservableCollection<RevitProjectFile>), typeof(SolveInPlace));

        /// <summary>
        /// Exposes the embedded options control so bindings can reach it through the window's
        /// DataContext.
        /// </summary>
        public static readonly DependencyProperty SelOptsControlProperty = DependencyProperty.Register("SelOptsControl", typeof(ucSelectOptions), typeof(SolveInPlace));

        public string ErrorMessage
        {
            get
            {
                return Conversions.ToString(GetValue(ErrorMessageProperty));
            }
            set
            {
                SetValue(ErrorMessageProperty, value);
            }
        }

        public bool ShowProjectFiles
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ShowProjectFilesProperty));
            }
            set
            {
                SetValue(ShowProjectFilesProperty, value);
            }
        }

        public bool ThreeDActiveView
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ThreeDActiveViewProperty));
            }
            set
            {
                SetValue(ThreeDActiveViewProperty, value);
            }
        }

        public bool ThreeDSelViews
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ThreeDSelViewsProperty));
            }
            set
            {
                SetValue(ThreeDSelViewsProperty, value);
            }
        }

        public bool ThreeD
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ThreeDProperty));
            }
            set
            {
                SetValue(ThreeDProperty, value);
            }
        }

        public bool ThreeDAndPlans
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ThreeDAndPlansProperty));
            }
            set
            {
                SetValue(ThreeDAndPlansProperty, value);
            }
        }

        public bool SelViews
        {
            get
            {
                return Conversions.ToBoolean(GetValue(SelViewsProperty));
            }
            set
            {
                SetValue(SelViewsProperty, value);
            }
        }

        public bool ActiveView
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ActiveViewProperty));
            }
            set
            {
                SetValue(ActiveViewProperty, value);
            }
        }

        public bool Everything
        {
            get
            {
                return Conversions.ToBoolean(GetValue(EverythingProperty));
            }
            set
            {
                SetValue(EverythingProperty, value);
            }
        }

        /// <summary>
        /// Conversions.ToByte unboxes the stored value; an unset property yields 0.
        /// </summary>
        public byte IsSelViewsChecked
        {
            get
            {
                return Conversions.ToByte(GetValue(IsSelViewsCheckedProperty));
            }
            set
            {
                SetValue(IsSelViewsCheckedProperty, value);
            }
        }

        public bool Mirror
        {
            get
            {
                return Conversions.ToBoolean(GetValue(MirrorProperty));
            }
            set
            {
                SetValue(MirrorProperty, value);
            }
        }

        public bool ExecuteRoutines
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ExecuteRoutinesProperty));
            }
            set
            {
                SetValue(ExecuteRoutinesProperty, value);
            }
        }

        public bool IsPreviewSolve
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsPreviewSolveProperty));
            }
            set
            {
                SetValue(IsPreviewSolveProperty, value);
            }
        }

        public ObservableCollection<RevitProjectFile> ProjectFiles
        {
            get
            {
                return (ObservableCollection<RevitProjectFile>)GetValue(ProjectFilesProperty);
            }
            set
            {
                SetValue(ProjectFilesProperty, value);
            }
        }

        public ucSelectOptions SelOptsControl
        {
            get
            {
                return (ucSelectOptions)GetValue(SelOptsControlProperty);
            }
            set
            {
                SetValue(SelOptsControlProperty, value);
            }
        }
        /// <summary>
        /// Registered under the name "Brushes" while the CLR wrapper is named Colors, so any
        /// binding has to use the property path Colors, which reads through this field.
        /// </summary>
        public static DependencyProperty ColorsProperty = DependencyProperty.Register("Brushes", typeof(ObservableCollection<SolidColorBrushModel>), typeof(SolveInPlace));

        public ObservableCollection<SolidColorBrushModel> Colors
        {
            get
            {
                return (ObservableCollection<SolidColorBrushModel>)GetValue(ColorsProperty);
            }
            set
            {
                SetValue(ColorsProperty, value);
            }
        }
        public static DependencyProperty LightColorsProperty = DependencyProperty.Register("LightColors", typeof(ObservableCollection<SolidColorBrushModel>), typeof(SolveInPlace));

        public ObservableCollection<SolidColorBrushModel> LightColors
        {
            get
            {
                return (ObservableCollection<SolidColorBrushModel>)GetValue(LightColorsProperty);
            }
            set
            {
                SetValue(LightColorsProperty, value);
            }
        }
        public static DependencyProperty DarkColorsProperty = DependencyProperty.Register("DarkColors", typeof(ObservableCollection<SolidColorBrushModel>), typeof(SolveInPlace));

        public ObservableCollection<SolidColorBrushModel> DarkColors
        {
            get
            {
                return (ObservableCollection<SolidColorBrushModel>)GetValue(DarkColorsProperty);
            }
            set
            {
                SetValue(DarkColorsProperty, value);
            }
        }
        public static DependencyProperty MyCanvasColorProperty = DependencyProperty.Register("MyCanvasColor", typeof(SolidColorBrushModel), typeof(SolveInPlace));

        public SolidColorBrushModel MyCanvasColor
        {
            get
            {
                return (SolidColorBrushModel)GetValue(MyCanvasColorProperty);
            }
            set
            {
                SetValue(MyCanvasColorProperty, value);
            }
        }
        public static DependencyProperty MyCutLineColorProperty = DependencyProperty.Register("MyCutLineColor", typeof(SolidColorBrushModel), typeof(SolveInPlace));

        public SolidColorBrushModel MyCutLineColor
        {
            get
            {
                return (SolidColorBrushModel)GetValue(MyCutLineColorProperty);
            }
            set
            {
                SetValue(MyCutLineColorProperty, value);
            }
        }
        /// <summary>
        /// SolveViewGroups and OriginalSolveViewGroups are filled by two separate GetViewGroups
        /// calls in RefreshViewSettings, so they are distinct collection instances.
        /// </summary>
        public static readonly DependencyProperty SolveViewGroupsProperty = DependencyProperty.Register("SolveViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(SolveInPlace));

        public ObservableCollection<ViewGroup> SolveViewGroups
        {
            get
            {
                return (ObservableCollection<ViewGroup>)GetValue(SolveViewGroupsProperty);
            }
            set
            {
                SetValue(SolveViewGroupsProperty, value);
            }
        }


        public static readonly DependencyProperty SolveViewsProperty = DependencyProperty.Register("SolveViews", typeof(ObservableCollection<ViewModel>), typeof(SolveInPlace));

        public ObservableCollection<ViewModel> SolveViews
        {
            get
            {
                return (ObservableCollection<ViewModel>)GetValue(SolveViewsProperty);
            }
            set
            {
                SetValue(SolveViewsProperty, value);
            }
        }


        /// <summary>
        /// Left unset until the checked-views choice passes OkCommand_CanExecute or
        /// SaveViewSettings runs. It holds a plain List, so changes to it do not raise collection
        /// notifications.
        /// </summary>
        public static readonly DependencyProperty SelSolveViewsProperty = DependencyProperty.Register("SelSolveViews", typeof(List<ViewModel>), typeof(SolveInPlace));

        public List<ViewModel> SelSolveViews
        {
            get
            {
                return (List<ViewModel>)GetValue(SelSolveViewsProperty);
            }
            set
            {
                SetValue(SelSolveViewsProperty, value);
            }
        }


        /// <summary>
        /// The constructor assigns this an empty collection, and RefreshViewSettings does not
        /// refill it.
        /// </summary>
        public static readonly DependencyProperty SolveElevationViewGroupsProperty = DependencyProperty.Register("SolveElevationViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(SolveInPlace));

        public ObservableCollection<ViewGroup> SolveElevationViewGroups
        {
            get
            {
                return (ObservableCollection<ViewGroup>)GetValue(SolveElevationViewGroupsProperty);
            }
            set
            {
                SetValue(SolveElevationViewGroupsProperty, value);
            }
        }

        public static readonly DependencyProperty SolveElevationViewsProperty = DependencyProperty.Register("SolveElevationViews", typeof(List<ViewModel>), typeof(SolveInPlace));

        public List<ViewModel> SolveElevationViews
        {
            get
            {
                return (List<ViewModel>)GetValue(SolveElevationViewsProperty);
            }
            set
            {
                SetValue(SolveElevationViewsProperty, value);
            }
        }

        public static readonly DependencyProperty SelSolveElevationViewsProperty = DependencyProperty.Register("SelSolveElevationViews", typeof(List<ViewModel>), typeof(SolveInPlace));

        public List<ViewModel> SelSolveElevationViews
        {
            get
            {
                return (List<ViewModel>)GetValue(SelSolveElevationViewsProperty);
            }
            set
            {
                SetValue(SelSolveElevationViewsProperty, value);
            }
        }


        /// <summary>
        /// Filled alongside SolveViewGroups from the same inputs, so it keeps a set of groups apart
        /// from the one the UI works on.
        /// </summary>
        public static readonly DependencyProperty OriginalSolveViewGroupsProperty = DependencyProperty.Register("OriginalSolveViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(SolveInPlace));

        public ObservableCollection<ViewGroup> OriginalSolveViewGroups
        {
            get
            {
                return (ObservableCollection<ViewGroup>)GetValue(OriginalSolveViewGroupsProperty);
            }
            set
            {
                SetValue(OriginalSolveViewGroupsProperty, value);
            }
        }


        public static readonly DependencyProperty OriginalElevationSolveViewGroupsProperty = DependencyProperty.Register("OriginalElevationSolveViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(SolveInPlace));

        public ObservableCollection<ViewGroup> OriginalElevationSolveViewGroups
        {
            get
            {
                return (ObservableCollection<ViewGroup>)GetValue(OriginalElevationSolveViewGroupsProperty);
            }
            set
            {
                SetValue(OriginalElevationSolveViewGroupsProperty, value);
            }
        }

        public static readonly DependencyProperty ThreeDAndSelToolTipProperty = DependencyProperty.Register("ThreeDAndSelToolTip", typeof(string), typeof(SolveInPlace));

        public string ThreeDAndSelToolTip
        {
            get
            {
                return Conversions.ToString(GetValue(ThreeDAndSelToolTipProperty));
            }
            set
            {
                SetValue(ThreeDAndSelToolTipProperty, value);
            }
        }

        public static readonly DependencyProperty ThreeDAnd2DPlansProperty = DependencyProperty.Register("ThreeDAnd2DPlans", typeof(string), typeof(SolveInPlace));

        public string ThreeDAnd2DPlans
        {
            get
            {
                return Conversions.ToString(GetValue(ThreeDAnd2DPlansProperty));
            }
            set
            {
                SetValue(ThreeDAnd2DPlansProperty, value);
            }
        }

        /// <summary>
        /// Set to true in the constructor and not changed elsewhere in this class.
        /// </summary>
        public static readonly DependencyProperty IsDisableMultipleViewsPreviewProperty = DependencyProperty.Register("IsDisableMultipleViewsPreview", typeof(bool), typeof(SolveInPlace));

        public bool IsDisableMultipleViewsPreview
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsDisableMultipleViewsPreviewProperty));
            }
            set
            {
                SetValue(IsDisableMultipleViewsPreviewProperty, value);
            }
        }

        /// <summary>
        /// Passes the click to the options control so that control's own mirror handling runs.
        /// </summary>
        private void Mirror_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug("SolveInPlace.Mirror_Click");
            ucSelOpts.Mirror_Click(RuntimeHelpers.GetObjectValue(sender), e);
        }

        /// <summary>
        /// Re-evaluates each project file after the option selections change. A file is enabled
        /// only if it exists, neither its solved nor its central file is open, and its rule is
        /// empty or evaluates true against the current selections.
        /// </summary>
        private void ucSelOpts_OptionSelectionsChanged(object sender, EventArgs e)
        {
            Logger.LogDebug("SolveInPlace.ucSelOpts_OptionSelectionsChanged");
            // Collects the selections from every option group; the false argument is forwarded to
            // GetSelOpts unchanged.
            var selOpts = new List<OptSel>();
            foreach (OptGroup g in ucSelOpts.OptGroups)
            {
                foreach (OptSel o in g.GetSelOpts(false))
                    selOpts.Add(o);
            }
            // ALWAYS is always added, and MIRROR is added when Mirror is set, so rules can refer
            // to these two names as if they were ordinary selections.
            selOpts.Add(new OptSel("ALWAYS", "", false));
            if (Mirror)
                selOpts.Add(new OptSel("MIRROR", "", false));
            foreach (RevitProjectFile pf in ProjectFiles)
            {
                if (pf.FileExists)
                {
                    // An open solved file or open central file disables the entry regardless of
                    // its rule.
                    if (!pf.IsSolvedFileOpen && !pf.IsCentralFileOpen)
                    {
                        // An empty or null rule means no condition, so the file is enabled.
                        // Otherwise OptionRule.SolveRule decides against the collected list.
                        if (string.IsNullOrEmpty(pf.Rule))
                            pf.IsEnabled = true;
                        else
                        {
                            pf.IsEnabled = OptionRule.SolveRule(selOpts, pf.Rule);
                        }
                    }
                    else {
                        pf.IsEnabled = false;
                    }
                }
                else
                {
                    pf.IsEnabled = false;
                }
                // A disabled file is also unchecked, so a file that becomes disabled does not stay
                // selected for the solve.
                if (pf.IsEnabled == false)
                    pf.IsChecked = false;
            }
        }

        /// <summary>
        /// Every read of this property builds a new RelayCommand around the same two handlers.
        /// </summary>
        public System.Windows.Input.ICommand OkCommand
        {
            get
            {
                return new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
            }
        }

        /// <summary>
        /// Besides returning whether OK may run, this maps the checked radio button onto the four
        /// ThreeD flags and IsSelViewsChecked and updates ErrorMessage. The flags therefore track
        /// the radio buttons whenever the command is queried.
        /// </summary>
        private bool OkCommand_CanExecute(object obj)
        {
            var _msgBoxResult = default(bool);
            // The 3D-plus-active-view choice requires the active view to be a solve view and not
            // one of the elevation views.
            if (rdbtn3DAnd2D.IsChecked == true)
            {
                ThreeD = false;
                ThreeDActiveView = true;
                ThreeDSelViews = false;
                ThreeDAndPlans = false;
                IsSelViewsChecked = 2;
                // IsSolveView also disables this radio button and sets the message when it fails,
                // so the result stays false.
                var isView = IsSolveView(doc, SolveViews);
                if (!isView)
                {
                    _msgBoxResult = false;
                }
                else
                {
                    // Example: if the active view's Id matches any entry in SolveElevationViews,
                    // the method returns false at once with the elevation message.
                    foreach (var item in SolveElevationViews)
                    {
                        if (item.View.Id == doc.ActiveView.Id)
                        {
                            ErrorMessage = "Elevations are not available with this command";
                            _msgBoxResult = false;
                            return _msgBoxResult;
                        }
                    }
                    ErrorMessage = "";
                    _msgBoxResult = true;
                }
            }
            else if (rdbtn3D.IsChecked == true)
            {
                // 3D only needs no view checks and is always accepted.
                ThreeD = true;
                ThreeDActiveView = false;
                ThreeDSelViews = false;
                ThreeDAndPlans = false;
                IsSelViewsChecked = 2;
                ErrorMessage = "";
                _msgBoxResult = true;
            }
            else if (rdbtn3DAndSel.IsChecked == true)
            {
                // 3D plus selected views needs at least one checked view in SolveViews.
                ThreeD = false;
                ThreeDActiveView = false;
                ThreeDSelViews = true;
                ThreeDAndPlans = false;
                IsSelViewsChecked = 0;
                // Views whose IsChecked is null count as unchecked. Example: two of five views
                // checked gives a list of two and clears the message.
                SelSolveViews = SolveViews.Where(vm => vm.IsChecked.GetValueOrDefault()).ToList();              
                if(SelSolveViews != null)
                {
                    if (SelSolveViews.Count == 0)
                    {
                        ErrorMessage = "Please select a view(s)";
                        _msgBoxResult = false;
                    }
                    else
                    {
                        ErrorMessage = "";
                        _msgBoxResult = true;
                    }
                }
            }
            else if (rdbtn3DAnd2DPlans.IsChecked == true)
            {
                // 3D plus all plans is accepted without checks; SaveViewSettings later supplies
                // every solve view.
                ThreeD = false;
                ThreeDActiveView = false;
                ThreeDSelViews = false;
                ThreeDAndPlans = true;
                IsSelViewsChecked = 2;
                ErrorMessage = "";
                _msgBoxResult = true;
            }

            // This catches the case where no radio button matched, so all four flags stay false
            // and OK is refused with a prompt.
            if (!ThreeD && !ThreeDActiveView && !ThreeDSelViews && !ThreeDAndPlans)
            {
                ErrorMessage = "Please select a solve geometry option.";
                _msgBoxResult = false;
            }

            return _msgBoxResult;
        }

        /// <summary>
        /// The order matters: isCanceled is cleared and SelSolveViews is filled before the window
        /// closes, so the caller can read both afterwards. Setting DialogResult requires the window
        /// to have been opened with ShowDialog.
        /// </summary>
        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug("SolveInPlace.OkCommand_Execute");
            DialogResult = true;
            isCanceled = false;
            // Builds SelSolveViews from the flags that OkCommand_CanExecute last set.
            SaveViewSettings();
            GarbeRen.Revit.My.MySettings.Default.Save();
            Close();
        }

        /// <summary>
        /// Cancel is always allowed and only closes the window, leaving isCanceled true.
        /// </summary>
        public System.Windows.Input.ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
            }
        }

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug("SolveInPlace.CancelCommand_Execute");
            Close();
        }

        public System.Windows.Input.ICommand CheckAllProjectFilesCommand
        {
            get
            {
                return new RelayCommand(CheckAllProjectFilesCommand_Execute, CheckAllProjectFilesCommand_CanExecute);
            }
        }

        private bool CheckAllProjectFilesCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Only enabled files are checked, so files disabled by rule or open state stay unchecked.
        /// </summary>
        private void CheckAllProjectFilesCommand_Execute(object obj)
        {
            Logger.LogDebug("SolveInPlace.CheckAllProjectFilesCommand_Execute");
            foreach (var item in ProjectFiles)
            {
                if (item.IsEnabled)
                    item.IsChecked = true;
            }
        }

        public System.Windows.Input.ICommand UncheckAllProjectFilesCommand
        {
            get
            {
                return new RelayCommand(UncheckAllProjectFilesCommand_Execute, UncheckAllProjectFilesCommand_CanExecute);
            }
        }

        private bool UncheckAllProjectFilesCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Unchecks every file, enabled or not.
        /// </summary>
        private void UncheckAllProjectFilesCommand_Execute(object obj)
        {
            Logger.LogDebug("SolveInPlace.UncheckAllProjectFilesCommand_Execute");
            foreach (var item in ProjectFiles)
                item.IsChecked = false;
        }

        /// <summary>
        /// Reloads the view lists from the document and the view groups from the settings XML, then
        /// pre-checks the active view in SolveViews. Any exception is logged and reported instead
        /// of thrown, leaving the properties assigned before the failure in place.
        /// </summary>
        public void RefreshViewSettings()
        {
            Logger.LogDebug("SolveInPlace.RefreshViewSettings");
            try
            {
                // The XML is loaded first, so a missing or unreadable settings file fails before
                // any property is replaced.
                var xdoc = GarbeRenXml.garbeRenXmlService.GetXdoc(lspecFile);
                // The grouped lists use the true form of GetSolveViews, while the flat SolveViews
                // list below uses the false form.
                List<ViewModel> _solveViews = SettingTools.GetSolveViews(doc, true);
                List<ViewModel> _solveElevationViews = SettingTools.GetSolveElevationViews(doc, true);
                // SolveElevationViews is assigned before the group calls, so it keeps the new list
                // even if GetViewGroups throws.
                SolveElevationViews = _solveElevationViews;
                OriginalSolveViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xdoc, doc, ViewGroupType.SolveViews, _solveViews, null, true));
                SolveViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xdoc, doc, ViewGroupType.SolveViews, _solveViews, null, true));
                // SolveViews is replaced by a new collection, so anything holding the previous
                // instance no longer sees updates.
                SolveViews = new ObservableCollection<ViewModel>(SettingTools.GetSolveViews(doc, false));
                // Example: if the active view's Id value is 1234, the entry with ViewId 1234
                // starts checked, which makes it the default pick for the checked-views choice.
                foreach (ViewModel v in SolveViews)
                {
                    if (v.ViewId == doc.ActiveView.Id.Value)
                        v.IsChecked = true;
                }
            }
            catch (System.IO.FileNotFoundException fileNotFoundEx)
            {
                // FileNotFoundException is caught before IOException because it derives from it;
                // reversing the two clauses would not compile.
                Logger.HandleXmlFileError(this.lspecFile, "read", fileNotFoundEx);
            }
            catch (System.IO.IOException ioEx)
            {
                Logger.HandleXmlFileError(this.lspecFile, "read", ioEx);
            }
            catch (UnauthorizedAccessException unauthorizedEx)
            {
                Logger.HandleXmlFileError(this.lspecFile, "read", unauthorizedEx);
            }
            catch (XmlException xmlEx)
            {
                Logger.HandleXmlFileError(this.lspecFile, "read", xmlEx);
            }
            catch (Exception ex)
            {
                // Any other failure is logged as a warning and shown to the user through the error
                // dialog.
                Logger.LogWarning($"Unexpected error in {nameof(SolveInPlace)}.{nameof(RefreshViewSettings)}: {ex.Message}");
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading view settings");
            }
        }

        /// <summary>
        /// Sets SelSolveViews from whichever ThreeD flag is set: the checked views for the
        /// checked-views choice, every solve view for all plans, and null for the other two
        /// choices.
        /// </summary>
        public void SaveViewSettings()
        {
            Logger.LogDebug("SolveInPlace.SaveViewSettings");

            // Comparing true with each flag is the same as testing the flag directly;
            // ThreeDSelViews is tested first if both were set.
            var primaryView = true;
            if (primaryView == ThreeDSelViews)
            {
                SelSolveViews = SolveViews.Where(vm => vm.IsChecked.GetValueOrDefault()).ToList();
            }
            else if (primaryView == ThreeDAndPlans)
            {
                // Copies every solve view into a new list, whether or not it is checked.
                SelSolveViews = SolveViews.ToList();
            }
            else
            {
                // Null tells the caller that no explicit view list applies to 3D-only or
                // active-view solves.
                SelSolveViews = null;
            }
        }     

        /// <summary>
        /// The parameters hide the fields of the same names, so the check uses the arguments passed
        /// in. The constructor and OkCommand_CanExecute both pass the window's own values.
        /// </summary>
        public bool IsSolveView(Autodesk.Revit.DB.Document doc, ObservableCollection<ViewModel> SolveViews)
        {
            // Views are matched by element Id with the document's current active view; an empty
            // list always gives false.
            var found = SolveViews.Any(v => v.View.Id == doc.ActiveView.Id);
            if (!found)
            {
                // A true result does not re-enable the radio button or clear the message, so once
                // disabled it stays disabled for the life of the window.
                rdbtn3DAnd2D.IsEnabled = false;
                ErrorMessage = "Active view is not a solve view. To solve annotations on this view please add this as a solve view.";
                return false;
            }
            else
            {
                return true;
            }
        }
    }
}
