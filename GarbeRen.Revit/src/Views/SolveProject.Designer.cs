#pragma warning disable CS1591
#pragma warning disable CS0108
#pragma warning disable CS0114
#pragma warning disable CS8036
#pragma warning disable CS8607
using System.Windows;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    public class SolveProject : System.Windows.Window, System.Windows.Markup.IComponentConnector
    {

        public string lspecFile;
        public Autodesk.Revit.DB.Document doc;
        private GarbeRen.Common.Views.ucSelectOptions _ucSelOpts;

        internal virtual GarbeRen.Common.Views.ucSelectOptions ucSelOpts
        {
            get
            {
                return _ucSelOpts;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _ucSelOpts = value;
            }
        }
        public bool isCanceled;
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(SolveProject));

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

        public static readonly DependencyProperty ShowProjectFilesProperty = DependencyProperty.Register("ShowProjectFiles", typeof(bool), typeof(SolveProject));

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

        public static readonly DependencyProperty IsXrayInstalledProperty = DependencyProperty.Register("IsXrayInstalled", typeof(bool), typeof(SolveProject));

        public bool IsXrayInstalled
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsXrayInstalledProperty));
            }
            set
            {
                SetValue(IsXrayInstalledProperty, value);
            }
        }

        public static readonly DependencyProperty ExportFBXProperty = DependencyProperty.Register("ExportFBX", typeof(bool), typeof(SolveProject));

        public bool ExportFBX
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ExportFBXProperty));
            }
            set
            {
                SetValue(ExportFBXProperty, value);
            }
        }

        public static readonly DependencyProperty ExportIFCProperty = DependencyProperty.Register("ExportIFC", typeof(bool), typeof(SolveProject));

        public bool ExportIFC
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ExportIFCProperty));
            }
            set
            {
                SetValue(ExportIFCProperty, value);
            }
        }

        public static readonly DependencyProperty ExportXrayProperty = DependencyProperty.Register("ExportXray", typeof(bool), typeof(SolveProject));

        public bool ExportXray
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ExportXrayProperty));
            }
            set
            {
                SetValue(ExportXrayProperty, value);
            }
        }

        public static readonly DependencyProperty MirrorProperty = DependencyProperty.Register("Mirror", typeof(bool), typeof(SolveProject));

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

        public static readonly DependencyProperty ExecuteRoutinesProperty = DependencyProperty.Register("ExecuteRoutines", typeof(bool), typeof(SolveProject));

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

        public static readonly DependencyProperty IsPreviewSolveProperty = DependencyProperty.Register("IsPreviewSolve", typeof(bool), typeof(SolveProject));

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

        public static readonly DependencyProperty ProjectFilesProperty = DependencyProperty.Register("ProjectFiles", typeof(System.Collections.ObjectModel.ObservableCollection<Common.Models.RevitProjectFile>), typeof(SolveProject));

        public System.Collections.ObjectModel.ObservableCollection<Common.Models.RevitProjectFile> ProjectFiles
        {
            get
            {
                return (System.Collections.ObjectModel.ObservableCollection<Common.Models.RevitProjectFile>)GetValue(ProjectFilesProperty);
            }
            set
            {
                SetValue(ProjectFilesProperty, value);
            }
        }
        public static readonly DependencyProperty SelOptsControlProperty = DependencyProperty.Register("SelOptsControl", typeof(Common.Views.ucSelectOptions), typeof(SolveProject));

        public Common.Views.ucSelectOptions SelOptsControl
        {
            get
            {
                return (Common.Views.ucSelectOptions)GetValue(SelOptsControlProperty);
            }
            set
            {
                SetValue(SelOptsControlProperty, value);
            }
        }

        public static readonly DependencyProperty IsAuthorizedProperty = DependencyProperty.Register("IsAuthorized", typeof(bool), typeof(SolveProject));

        public bool IsAuthorized
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsAuthorizedProperty));
            }
            set
            {
                SetValue(IsAuthorizedProperty, value);
            }
        }

        public static readonly DependencyProperty CloudModelProperty = DependencyProperty.Register("CloudModel", typeof(bool), typeof(SolveProject));

        public bool CloudModel
        {
            get
            {
                return Conversions.ToBoolean(GetValue(CloudModelProperty));
            }
            set
            {
                SetValue(CloudModelProperty, value);
            }
        }

        private void Mirror_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "SolveProject", "Mirror_Click"));
            ucSelOpts.Mirror_Click(sender, e);
        }

        public static readonly DependencyProperty MirrorToolTipProperty = DependencyProperty.Register("MirrorToolTip", typeof(string), typeof(SolveProject));

        public string MirrorToolTip
        {
            get
            {
                return Conversions.ToString(GetValue(MirrorToolTipProperty));
            }
            set
            {
                SetValue(MirrorToolTipProperty, value);
            }
        }

        public static readonly DependencyProperty IsEnableNewMirrorPostCommandProperty = DependencyProperty.Register("IsEnableNewMirrorPostCommand", typeof(bool), typeof(SolveProject));

        public bool IsEnableNewMirrorPostCommand
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsEnableNewMirrorPostCommandProperty));
            }
            set
            {
                SetValue(IsEnableNewMirrorPostCommandProperty, value);
            }
        }

        private void ucSelOpts_OptionSelectionsChanged(object sender, System.EventArgs e)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "SolveProject", "ucSelOpts_OptionSelectionsChanged"));
            System.Collections.Generic.List<GarbeRen.Common.Models.OptSel> checkedObjects = new System.Collections.Generic.List<GarbeRen.Common.Models.OptSel>();
            foreach (GarbeRen.Common.Models.OptGroup optG in ucSelOpts.OptGroups)
            {
                foreach (GarbeRen.Common.Models.OptSel optSel in optG.GetSelOpts(false))
                    checkedObjects.Add(optSel);
            }

            checkedObjects.Add(new GarbeRen.Common.Models.OptSel("ALWAYS", "", false));
            if (Mirror)
                checkedObjects.Add(new GarbeRen.Common.Models.OptSel("MIRROR", "", false));
            foreach (GarbeRen.Common.Models.RevitProjectFile rpf in ProjectFiles)
            {
                if (!rpf.IsCloudModel && !rpf.FileExists)
                {
                    rpf.IsEnabled = false;
                }
                else if (!rpf.IsSolvedFileOpen && !rpf.IsCentralFileOpen)
                {
                    if (string.IsNullOrEmpty(rpf.Rule))
                        rpf.IsEnabled = true;
                    else
                    {
                        rpf.IsEnabled = GarbeRen.Common.OptionRule.SolveRule(checkedObjects, rpf.Rule);
                    }
                }
                else
                {
                    rpf.IsEnabled = false;
                }
            }
        }

        public System.Windows.Input.ICommand OkCommand
        {
            get
            {
                return new GarbeRen.Revit.Helpers.RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
            }
        }

        private bool OkCommand_CanExecute(object obj)
        {
            if (ShowProjectFiles)
            {
                foreach (GarbeRen.Common.Models.RevitProjectFile rpf in ProjectFiles)
                {
                    if (rpf.IsChecked)
                    {
                        ErrorMessage = "";
                        return true;
                    }
                }

                ErrorMessage = "Please select project file(s).";
                return false;
            }
            else
            {
                return true;
            }
        }

        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "SolveProject", "OkCommand_Execute"));
            DialogResult = true;
            isCanceled = false;
            Close();
        }

        public System.Windows.Input.ICommand CancelCommand
        {
            get
            {
                return new GarbeRen.Revit.Helpers.RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
            }
        }

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "SolveProject", "CancelCommand_Execute"));
            isCanceled = true;
            Close();
        }

        public System.Windows.Input.ICommand CheckAllProjectFilesCommand
        {
            get
            {
                return new GarbeRen.Revit.Helpers.RelayCommand(CheckAllProjectFilesCommand_Execute, CheckAllProjectFilesCommand_CanExecute);
            }
        }

        private bool CheckAllProjectFilesCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CheckAllProjectFilesCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "SolveProject", "CheckAllProjectFilesCommand_Execute"));
            foreach (GarbeRen.Common.Models.RevitProjectFile rpf in ProjectFiles)
            {
                if (rpf.IsEnabled)
                    rpf.IsChecked = true;
            }
        }

        public System.Windows.Input.ICommand UncheckAllProjectFilesCommand
        {
            get
            {
                return new GarbeRen.Revit.Helpers.RelayCommand(UncheckAllProjectFilesCommand_Execute, UncheckAllProjectFilesCommand_CanExecute);
            }
        }

        private bool UncheckAllProjectFilesCommand_CanExecute(object obj)
        {
            return true;
        }

        private void UncheckAllProjectFilesCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "SolveProject", "UncheckAllProjectFilesCommand_Execute"));
            foreach (GarbeRen.Common.Models.RevitProjectFile rpf in ProjectFiles)
                rpf.IsChecked = false;
        }

        public SolveProject(Autodesk.Revit.DB.Document _doc, int _NumErrors)
        {
            InitializeComponent();

            doc = _doc;
            ProjectFiles = new System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.RevitProjectFile>();
            IsXrayInstalled = SettingTools.IsXrayInstalled();

            IsAuthorized = GarbeRen.Revit.AutoDesk_Platform_Services.TokenHandler.CurrentToken is not null;

            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            System.Collections.Generic.List<Models.RevitSolveRoutine> solveRoutines = SettingTools.GetSolveRoutines(lspecFile);
            bool enableCbSolveRoutines = false;
            foreach (Models.RevitSolveRoutine s in solveRoutines)
            {
                if (s.IsEnabled)
                {
                    enableCbSolveRoutines = true;
                    break;
                }
            }

            cbSolveRoutines.IsEnabled = enableCbSolveRoutines;
            if (_NumErrors > 0)
                ErrorMessage = "Warning: (" + Conversions.ToString(_NumErrors) + ") option rule errors found in project.";
            else
            {
                ErrorMessage = "";
            }

            ucSelOpts.lspecFile = lspecFile;
            SelOptsControl = ucSelOpts;
            SelOptsControl.Platform = Common.GarbeRenPlatform.RevitWPF;
            DataContext = this;
        }

        internal virtual System.Windows.Controls.CheckBox cbFBX
        {
            get
            {
                return _cbFBX;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _cbFBX = value;
            }
        }
        private System.Windows.Controls.CheckBox _cbFBX;

        internal virtual System.Windows.Controls.CheckBox cbIFC
        {
            get
            {
                return _cbIFC;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _cbIFC = value;
            }
        }
        private System.Windows.Controls.CheckBox _cbIFC;

        internal virtual System.Windows.Controls.CheckBox cbXRAY
        {
            get
            {
                return _cbXRAY;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _cbXRAY = value;
            }
        }
        private System.Windows.Controls.CheckBox _cbXRAY;

        internal virtual System.Windows.Controls.GroupBox gbSettings
        {
            get
            {
                return _gbSettings;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _gbSettings = value;
            }
        }
        private System.Windows.Controls.GroupBox _gbSettings;

        internal virtual System.Windows.Controls.CheckBox cbSolveRoutines
        {
            get
            {
                return _cbSolveRoutines;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _cbSolveRoutines = value;
            }
        }
        private System.Windows.Controls.CheckBox _cbSolveRoutines;
        private bool _contentLoaded;

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
        public void InitializeComponent()
        {
            if (_contentLoaded)
            {
                return;
            }

            _contentLoaded = true;
            var resourceLocater = new System.Uri("/GarbeRen.Revit;V27.1.0.0;component/views/solveproject.xaml", System.UriKind.Relative);
            System.Windows.Application.LoadComponent(this, resourceLocater);
        }

        /// <summary>
        /// Connect
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public void Connect(int connectionId, object target) 
        {
            if (connectionId == 1)
            {
                this.ucSelOpts = ((Common.Views.ucSelectOptions)(target));
                this.ucSelOpts.OptionSelectionsChanged += new System.EventHandler(this.ucSelOpts_OptionSelectionsChanged);
                return;
            }

            if (connectionId == 2)
            {
                this.cbFBX = ((System.Windows.Controls.CheckBox)(target));
                return;
            }

            if (connectionId == 3)
            {
                this.cbIFC = ((System.Windows.Controls.CheckBox)(target));
                return;
            }

            if (connectionId == 4)
            {
                this.cbXRAY = ((System.Windows.Controls.CheckBox)(target));
                return;
            }

            if (connectionId == 5)
            {
                this.gbSettings = ((System.Windows.Controls.GroupBox)(target));
                return;
            }

            if (connectionId == 6)
            {
                var sender = ((System.Windows.Controls.CheckBox)(target));
                sender.Click += new System.Windows.RoutedEventHandler(this.Mirror_Click);
                return;
            }

            if (connectionId == 7)
            {
                this.cbSolveRoutines = ((System.Windows.Controls.CheckBox)(target));
                return;
            }

            this._contentLoaded = true;
        }
    }
}
