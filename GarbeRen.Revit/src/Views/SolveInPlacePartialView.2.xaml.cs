using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using static GarbeRen.Common.GarbeRenXml;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Xml;
using System.Collections.Generic;
using GarbeRen.Revit.ViewModels;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated()]
    public class SolveInPlacePartialView : System.Windows.Controls.StackPanel, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    {

        public UIApplication uiapp;
        public Document doc;
        public string lspecfile;

        public static readonly System.Windows.DependencyProperty SelSolveViewsProperty = System.Windows.DependencyProperty.Register("SelSolveViews", typeof(ObservableCollection<ViewModel>), typeof(SolveInPlacePartialView));

        public static readonly System.Windows.DependencyProperty SolveViewsProperty = System.Windows.DependencyProperty.Register("SolveViews", typeof(ObservableCollection<ViewModel>), typeof(SolveInPlacePartialView));

        public static readonly System.Windows.DependencyProperty OriginalSolveViewGroupsProperty = System.Windows.DependencyProperty.Register("OriginalSolveViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(SolveInPlacePartialView));

        public static readonly System.Windows.DependencyProperty SolveViewGroupsProperty = System.Windows.DependencyProperty.Register("SolveViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(SolveInPlacePartialView));

        public static readonly System.Windows.DependencyProperty ThreeDProperty = System.Windows.DependencyProperty.Register("ThreeD", typeof(bool), typeof(SolveInPlacePartialView));

        public static readonly System.Windows.DependencyProperty ThreeDActiveViewProperty = System.Windows.DependencyProperty.Register("ThreeDActiveView", typeof(bool), typeof(SolveInPlacePartialView));

        public static readonly System.Windows.DependencyProperty ThreeDSelViewsProperty = System.Windows.DependencyProperty.Register("ThreeDSelViews", typeof(bool), typeof(SolveInPlacePartialView));

        public static readonly System.Windows.DependencyProperty ThreeDAndPlansProperty = System.Windows.DependencyProperty.Register("ThreeDAndPlans", typeof(bool), typeof(SolveInPlacePartialView));

        public static readonly System.Windows.DependencyProperty ColorsProperty = System.Windows.DependencyProperty.Register("Brushes", typeof(ObservableCollection<SolidColorBrushModel>), typeof(SolveInPlacePartialView));

        public static readonly System.Windows.DependencyProperty LightColorsProperty = System.Windows.DependencyProperty.Register("LightColors", typeof(List<SolidColorBrushModel>), typeof(SolveInPlacePartialView));

        public static readonly System.Windows.DependencyProperty ThreeDAndSelToolTipProperty = System.Windows.DependencyProperty.Register("ThreeDAndSelToolTip", typeof(string), typeof(SolveInPlacePartialView));

        public static readonly System.Windows.DependencyProperty ThreeDAnd2DPlansProperty = System.Windows.DependencyProperty.Register("ThreeDAnd2DPlans", typeof(string), typeof(SolveInPlacePartialView));

        public static readonly System.Windows.DependencyProperty IsDisableMultipleViewsPreviewProperty = System.Windows.DependencyProperty.Register("IsDisableMultipleViewsPreview", typeof(bool), typeof(SolveInPlacePartialView));

        /// <summary>
        /// Gets or sets the sel solve views.
        /// </summary>
        /// <value>The sel solve views.</value>
        public ObservableCollection<ViewModel> SelSolveViews
        {
            get
            {
                return (ObservableCollection<ViewModel>)(GetValue(SolveInPlacePartialView.SelSolveViewsProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.SelSolveViewsProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the solve views.
        /// </summary>
        /// <value>The solve views.</value>
        public ObservableCollection<ViewModel> SolveViews
        {
            get
            {
                return (ObservableCollection<ViewModel>)(GetValue(SolveInPlacePartialView.SolveViewsProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.SolveViewsProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the original solve view groups.
        /// </summary>
        /// <value>The original solve view groups.</value>
        public ObservableCollection<ViewGroup> OriginalSolveViewGroups
        {
            get
            {
                return (ObservableCollection<ViewGroup>)(GetValue(SolveInPlacePartialView.OriginalSolveViewGroupsProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.OriginalSolveViewGroupsProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the solve view groups.
        /// </summary>
        /// <value>The solve view groups.</value>
        public ObservableCollection<ViewGroup> SolveViewGroups
        {
            get
            {
                return (ObservableCollection<ViewGroup>)(GetValue(SolveInPlacePartialView.SolveViewGroupsProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.SolveViewGroupsProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the three d.
        /// </summary>
        /// <value>The three d.</value>
        public bool ThreeD
        {
            get
            {
                return Conversions.ToBoolean(GetValue(SolveInPlacePartialView.ThreeDProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.ThreeDProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [three d active view].
        /// </summary>
        /// <value><c>true</c> if [three d active view]; otherwise, <c>false</c>.</value>
        public bool ThreeDActiveView
        {
            get
            {
                return Conversions.ToBoolean(GetValue(SolveInPlacePartialView.ThreeDActiveViewProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.ThreeDActiveViewProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [three d sel views].
        /// </summary>
        /// <value><c>true</c> if [three d sel views]; otherwise, <c>false</c>.</value>
        public bool ThreeDSelViews
        {
            get
            {
                return Conversions.ToBoolean(GetValue(SolveInPlacePartialView.ThreeDSelViewsProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.ThreeDSelViewsProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [three d and plans].
        /// </summary>
        /// <value><c>true</c> if [three d and plans]; otherwise, <c>false</c>.</value>
        public bool ThreeDAndPlans
        {
            get
            {
                return Conversions.ToBoolean(GetValue(SolveInPlacePartialView.ThreeDAndPlansProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.ThreeDAndPlansProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the colors.
        /// </summary>
        /// <value>The colors.</value>
        public ObservableCollection<SolidColorBrushModel> Colors
        {
            get
            {
                return (ObservableCollection<SolidColorBrushModel>)(GetValue(SolveInPlacePartialView.ColorsProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.ColorsProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the light colors.
        /// </summary>
        /// <value>The light colors.</value>
        public List<SolidColorBrushModel> LightColors
        {
            get
            {
                return (List<SolidColorBrushModel>)(GetValue(SolveInPlacePartialView.LightColorsProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.LightColorsProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the three d and sel tool tip.
        /// </summary>
        /// <value>The three d and sel tool tip.</value>
        public string ThreeDAndSelToolTip
        {
            get
            {
                return Conversions.ToString(GetValue(SolveInPlacePartialView.ThreeDAndSelToolTipProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.ThreeDAndSelToolTipProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the three d and2 d plans.
        /// </summary>
        /// <value>The three d and2 d plans.</value>
        public string ThreeDAnd2DPlans
        {
            get
            {
                return Conversions.ToString(GetValue(SolveInPlacePartialView.ThreeDAnd2DPlansProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.ThreeDAnd2DPlansProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [is disable multiple views preview].
        /// </summary>
        /// <value><c>true</c> if [is disable multiple views preview]; otherwise, <c>false</c>.</value>
        public bool IsDisableMultipleViewsPreview
        {
            get
            {
                return Conversions.ToBoolean(GetValue(SolveInPlacePartialView.IsDisableMultipleViewsPreviewProperty));
            }

            set
            {
                SetValue(SolveInPlacePartialView.IsDisableMultipleViewsPreviewProperty, value);
            }
        }

        /// <summary>
        /// Checks the radio button checked.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.Windows.RoutedEventArgs"/> instance containing the event data.</param>
        public void CheckRadioButtonChecked(object sender, System.Windows.RoutedEventArgs e)
        {

            Logger.LogDebug($"{"SolveInPlacePartialView"}.{"CheckRadioButtonChecked"}");
            bool boolean = true;
            if (Operators.ConditionalCompareObjectEqual(this.rdbtn3D.IsChecked, boolean, false))
            {
                this.lbViews.Visibility = System.Windows.Visibility.Collapsed;
                this.tbError.Text = "";
            }
            else if (Operators.ConditionalCompareObjectEqual(this.rdbtn3DAnd2D.IsChecked, boolean, false))
            {
                this.lbViews.Visibility = System.Windows.Visibility.Collapsed;
                if ((this.rdbtn3DAnd2D.IsEnabled == false))
                {
                    this.tbError.Text = "Active view is not a solve view. To solve annotations on this view please add this as a solve view.";
                }
                else
                {
                    this.tbError.Text = "";
                }
            }
            else if (Operators.ConditionalCompareObjectEqual(this.rdbtn3DAndSel.IsChecked, boolean, false))
            {
                this.lbViews.Visibility = System.Windows.Visibility.Visible;
                this.GetCheckedItems(RuntimeHelpers.GetObjectValue(sender), e);
            }
            else if (Operators.ConditionalCompareObjectEqual(this.rdbtn3DAnd2DPlans.IsChecked, boolean, false))
            {
                this.lbViews.Visibility = System.Windows.Visibility.Collapsed;
                this.SelSolveViews = this.SolveViews;
                this.tbError.Text = "";
            }
        }

        /// <summary>
        /// Refreshes the view settings.
        /// </summary>
        public void RefreshViewSettings()
        {
            Logger.LogDebug($"{"SolveInPlacePartialView"}.{"RefreshViewSettings"}");
            try
            {
                //1) Load setting from XML.
                var xdoc = GarbeRenXml.garbeRenXmlService.GetXdoc(this.lspecfile);
                this.SolveViews = new ObservableCollection<ViewModel>(SettingTools.GetSolveViews(this.doc, true));
                var elevationViews = SettingTools.GetSolveElevationViews(this.doc, true);
                this.OriginalSolveViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xdoc, this.doc, ViewGroupType.SolveViews, new List<ViewModel>(this.SolveViews), null, true));
                this.SolveViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xdoc, this.doc, ViewGroupType.SolveViews, new List<ViewModel>(this.SolveViews), null, true));

                //2) Load settings from the Revit document.
                this.SolveViews = new ObservableCollection<ViewModel>(SettingTools.GetSolveViews(this.doc, false));
                foreach (ViewModel view in this.SolveViews)
                {
                    if ((view.ViewId == this.doc.ActiveView.Id.Value))
                    {
                        view.IsChecked = true;
                    }
                }
            }
            catch (System.IO.FileNotFoundException ex)
            {
                Logger.HandleXmlFileError(this.lspecfile, "read", ex);
            }
            catch (System.IO.IOException ex)
            {
                Logger.HandleXmlFileError(this.lspecfile, "read", ex);
            }
            catch (System.UnauthorizedAccessException ex)
            {
                Logger.HandleXmlFileError(this.lspecfile, "read", ex);
            }
            catch (System.Xml.XmlException ex)
            {
                Logger.HandleXmlFileError(this.lspecfile, "read", ex);
            }
            catch (System.Exception ex)
            {
                Logger.LogWarning($"Unexpected error in {nameof(SolveInPlacePartialView)}.{nameof(RefreshViewSettings)}: {ex.Message}");
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading view settings");
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SolveInPlacePartialView"/> class.
        /// </summary>
        /// <param name="ui">The ui.</param>
        /// <param name="_doc">The _doc.</param>
        /// <param name="_lspecfile">The _lspecfile.</param>
        public SolveInPlacePartialView(UIApplication ui, Document _doc, string _lspecfile)
        {
            this.uiapp = ui;
            this.doc = _doc;
            this.lspecfile = _lspecfile;
            this.InitializeComponent();
            this.RefreshViewSettings();
            if (this.SolveViews == null)
            {
                this.SolveViews = new ObservableCollection<ViewModel>();
            }

            bool active = this.SolveViews.Any(v => v.View.Id == this.doc.ActiveView.Id);
            if (!active)
            {
                this.rdbtn3DAnd2D.IsEnabled = false;
            }
            this.lbViews.ItemsSource = this.SolveViews;
            this.lbViews.Visibility = System.Windows.Visibility.Collapsed;

            string lspecfileuser = GarbeRenDefaults.GetLspecfileUser(this.lspecfile);
            bool boolean = true;
            if (boolean == this.ThreeD)
            {
                this.rdbtn3D.IsChecked = true;
            }
            else if (boolean == this.ThreeDActiveView)
            {
                this.rdbtn3DAnd2D.IsChecked = true;
            }
            else if (boolean == this.ThreeDSelViews)
            {
                this.rdbtn3DAndSel.IsChecked = true;
            }
            else if (boolean == this.ThreeDAndPlans)
            {
                this.rdbtn3DAnd2DPlans.IsChecked = true;
            }

            // Load default user
            this.ThreeD = GetUserScopeBoxPreview3DOnlySel(lspecfileuser);
            this.ThreeDActiveView = GetUserScopeBoxPreview3DActiveSel(lspecfileuser);
            this.ThreeDSelViews = GetUserScopeBoxPreview3DSelectedSel(lspecfileuser);
            this.ThreeDAndPlans = GetUserScopeBoxPreview3DAllPlansSel(lspecfileuser);

            // Initialize tooltips
            this.ThreeDAndSelToolTip = "This option is not available for multiple views.";
            this.ThreeDAnd2DPlans = "This option is not available for multiple views.";
            this.IsDisableMultipleViewsPreview = true;

            // Old configs 
            if (this.ThreeDSelViews || this.ThreeDAndPlans)
            {
                this.ThreeDSelViews = false;
                this.ThreeDAndPlans = false;
                this.ThreeD = true;
            }

            // All setting's false
            if ((!this.ThreeD && !this.ThreeDActiveView && !this.ThreeDSelViews && !this.ThreeDAndPlans))
            {
                this.ThreeD = true;
                this.ThreeDActiveView = false;
                this.ThreeDSelViews = false;
                this.ThreeDAndPlans = false;
            }

            if (!this.ThreeDSelViews)
            {
                this.lbViews.Visibility = System.Windows.Visibility.Collapsed;
            }

            this.SelSolveViews = null;
            DataContext = this;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SolveInPlacePartialView"/> class.
        /// </summary>
        /// <param name="viewModel"></param>
        public SolveInPlacePartialView(SolveInPlacePartialViewModel viewModel)
        {
            this.InitializeComponent();
            base.DataContext = viewModel;
            this.ThreeD = this.rdbtn3D.IsChecked.Value;
        }

        /// <summary>
        /// Gets the checked items.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The e.</param>
        private void GetCheckedItems(object sender, System.Windows.RoutedEventArgs e)
        {
            Logger.LogDebug($"{"SolveInPlacePartialView"}.{"GetCheckedItems"}");

            ObservableCollection<ViewModel> sv = new ObservableCollection<ViewModel>();

            foreach (ViewModel item in this.SolveViews)
            {
                if (item.IsChecked == true)
                {
                    sv.Add(item);
                }
            }

            this.SelSolveViews = sv;
            if ((this.rdbtn3DAndSel.IsChecked == true & sv.Count == 0))
            {
                this.tbError.Text = "Please select a view(s)";
            }
            else
            {
                this.tbError.Text = "";
            }
        }

        internal virtual System.Windows.Controls.RadioButton rdbtn3D
        {
            get
            {
                return _rdbtn3D;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _rdbtn3D = value;
            }
        }

        private System.Windows.Controls.RadioButton _rdbtn3D;

        internal virtual System.Windows.Controls.RadioButton rdbtn3DAnd2D
        {
            get
            {
                return _rdbtn3DAnd2D;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _rdbtn3DAnd2D = value;
            }
        }

        private System.Windows.Controls.RadioButton _rdbtn3DAnd2D;

        internal virtual System.Windows.Controls.RadioButton rdbtn3DAndSel
        {
            get
            {
                return _rdbtn3DAndSel;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _rdbtn3DAndSel = value;
            }
        }

        private System.Windows.Controls.RadioButton _rdbtn3DAndSel;

        internal virtual System.Windows.Controls.ComboBox lbViews
        {
            get
            {
                return _lbViews;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _lbViews = value;
            }
        }

        private System.Windows.Controls.ComboBox _lbViews;

        internal virtual System.Windows.Controls.RadioButton rdbtn3DAnd2DPlans
        {
            get
            {
                return _rdbtn3DAnd2DPlans;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _rdbtn3DAnd2DPlans = value;
            }
        }

        private System.Windows.Controls.RadioButton _rdbtn3DAnd2DPlans;

        internal virtual System.Windows.Controls.TextBlock tbError
        {
            get
            {
                return _tbError;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _tbError = value;
            }
        }

        private System.Windows.Controls.TextBlock _tbError;
        private bool _contentLoaded;

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [DebuggerNonUserCode()]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
        public void InitializeComponent()
        {
            if (_contentLoaded)
            {
                return;
            }

            _contentLoaded = true;
            var resourceLocater = new System.Uri("/GarbeRen.Revit;V27.1.0.0;component/views/solveinplacepartialview.xaml", System.UriKind.Relative);
            System.Windows.Application.LoadComponent(this, resourceLocater);
        }

        [DebuggerNonUserCode()]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void Connect(int connectionId, object target)
        {
            if (connectionId == 1)
            {
                this.rdbtn3D = (System.Windows.Controls.RadioButton)target;
                this.rdbtn3D.Checked += new System.Windows.RoutedEventHandler(this.CheckRadioButtonChecked);
                this.rdbtn3D.Unchecked += new System.Windows.RoutedEventHandler(this.CheckRadioButtonChecked);
            }
            else if (connectionId == 2)
            {
                this.rdbtn3DAnd2D = (System.Windows.Controls.RadioButton)target;
                this.rdbtn3DAnd2D.Checked += new System.Windows.RoutedEventHandler(this.CheckRadioButtonChecked);
                this.rdbtn3DAnd2D.Unchecked += new System.Windows.RoutedEventHandler(this.CheckRadioButtonChecked);
            }
            else if (connectionId == 3)
            {
                this.rdbtn3DAndSel = (System.Windows.Controls.RadioButton)target;
                this.rdbtn3DAndSel.Checked += new System.Windows.RoutedEventHandler(this.CheckRadioButtonChecked);
                this.rdbtn3DAndSel.Unchecked += new System.Windows.RoutedEventHandler(this.CheckRadioButtonChecked);
            }
            else if (connectionId == 4)
            {
                this.lbViews = (System.Windows.Controls.ComboBox)target;
            }
            else if (connectionId == 6)
            {
                this.rdbtn3DAnd2DPlans = (System.Windows.Controls.RadioButton)target;
                this.rdbtn3DAnd2DPlans.Checked += new System.Windows.RoutedEventHandler(this.CheckRadioButtonChecked);
                this.rdbtn3DAnd2DPlans.Unchecked += new System.Windows.RoutedEventHandler(this.CheckRadioButtonChecked);
            }
            else if (connectionId == 7)
            {
                this.tbError = (System.Windows.Controls.TextBlock)target;
            }
            else
            {
                this._contentLoaded = true;
            }
        }

        [DebuggerNonUserCode()]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        void System.Windows.Markup.IStyleConnector.Connect(int connectionId, object target)
        {
            this.System_Windows_Markup_IStyleConnector_Connect(connectionId, target);
        }

        [DebuggerNonUserCode()]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void System_Windows_Markup_IStyleConnector_Connect(int connectionId, object target)
        {
            if (connectionId == 5)
            {
                ((System.Windows.Controls.CheckBox)(target)).Checked += new System.Windows.RoutedEventHandler(this.GetCheckedItems);
                ((System.Windows.Controls.CheckBox)(target)).Unchecked += new System.Windows.RoutedEventHandler(this.GetCheckedItems);
            }
        }
    }
}
