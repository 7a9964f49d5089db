/*
 * Collects the choices for solving a Revit document: export targets, mirroring, solve routines
 * and, when shown, which project files to include. The window is its own DataContext, and its
 * dependency properties back the XAML bindings. Each time the embedded option selector reports a
 * change, every listed project file is enabled or disabled by testing its option rule against the
 * current selections. OK is allowed only when project files are hidden or at least one of them is
 * checked. The outcome is left in DialogResult and isCanceled.
 */
namespace GarbeRen.Revit.Views
{
    using System;
    using System.Collections.Generic;
    using System.CodeDom.Compiler;
    using System.Resources;
    using System.Data;
    using System.Windows.Forms;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using Autodesk.Revit.DB;
    using GarbeRen.Common;
    using GarbeRen.Common.Models;
    using GarbeRen.Revit.Models;
    using GarbeRen.Revit;
    using GarbeRen.Common.Views;
    using GarbeRen.Revit.Helpers;
    using GarbeRen.Revit.AutoDesk_Platform_Services;
    using System.Windows;
    using System.Windows.Controls;
    using System.Collections.ObjectModel;
    using System.Windows.Input;
    using Logger = GarbeRen.Revit.Logger;
    using GarbeRenDefaults = GarbeRen.Revit.GarbeRenDefaults;

    [DesignerGenerated()]
    public partial class SolveProject : System.Windows.Window
    {
        public string lspecFile;
        /// <summary>
        /// Document given to the constructor; the settings XML for the option selector and the
        /// solve-routine check is read from it.
        /// </summary>
        public Document doc;
        /// <summary>
        /// Cancel sets this to true and OK sets it to false.
        /// </summary>
        public bool isCanceled = false;

        /// <summary>
        /// None of these registrations pass metadata, so the bool properties start false and the
        /// string and reference properties start null until code or bindings set them.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(SolveProject));
        public static readonly DependencyProperty ShowProjectFilesProperty = DependencyProperty.Register("ShowProjectFiles", typeof(bool), typeof(SolveProject));
        public static readonly DependencyProperty IsXrayInstalledProperty = DependencyProperty.Register("IsXrayInstalled", typeof(bool), typeof(SolveProject));    
        public static readonly DependencyProperty ExportFBXProperty = DependencyProperty.Register("ExportFBX", typeof(bool), typeof(SolveProject));
        public static readonly DependencyProperty ExportIFCProperty = DependencyProperty.Register("ExportIFC", typeof(bool), typeof(SolveProject));
        public static readonly DependencyProperty ExportXrayProperty = DependencyProperty.Register("ExportXray", typeof(bool), typeof(SolveProject));
        public static readonly DependencyProperty MirrorProperty = DependencyProperty.Register("Mirror", typeof(bool), typeof(SolveProject));
        public static readonly DependencyProperty ExecuteRoutinesProperty = DependencyProperty.Register("ExecuteRoutines", typeof(bool), typeof(SolveProject)); 
    
        public static readonly DependencyProperty IsPreviewSolveProperty = DependencyProperty.Register("IsPreviewSolve", typeof(bool), typeof(SolveProject));
        public static readonly DependencyProperty ProjectFilesProperty = DependencyProperty.Register("ProjectFiles", typeof(ObservableCollection<RevitProjectFile>), typeof(SolveProject));

        /// <summary>
        /// Exposes the named child control ucSelOpts so bindings can reach it; the constructor
        /// assigns it after giving it the settings XML.
        /// </summary>
        public static readonly DependencyProperty SelOptsControlProperty = DependencyProperty.Register("SelOptsControl", typeof(ucSelectOptions), typeof(SolveProject));
        public static readonly DependencyProperty IsAuthorizedProperty = DependencyProperty.Register("IsAuthorized", typeof(bool), typeof(SolveProject));
    
        public static readonly DependencyProperty CloudModelProperty = DependencyProperty.Register("CloudModel", typeof(bool), typeof(SolveProject));
        public static readonly DependencyProperty MirrorToolTipProperty = DependencyProperty.Register("MirrorToolTip", typeof(string), typeof(SolveProject));
        public static readonly DependencyProperty IsEnableNewMirrorPostCommandProperty = DependencyProperty.Register("IsEnableNewMirrorPostCommand", typeof(bool), typeof(SolveProject));


        public string ErrorMessage
        {
            get => (string)GetValue(ErrorMessageProperty);
            set => SetValue(ErrorMessageProperty, value);
        }
        public bool ShowProjectFiles
        {
            get => (bool)GetValue(ShowProjectFilesProperty);
            set => SetValue(ShowProjectFilesProperty, value);
        }
        public bool IsXrayInstalled
        {
            get => (bool)GetValue(IsXrayInstalledProperty);
            set => SetValue(IsXrayInstalledProperty, value);
        }
        public bool ExportFBX
        {
            get => (bool)GetValue(ExportFBXProperty);
            set => SetValue(ExportFBXProperty, value);
        }
        public bool ExportIFC
        {
            get => (bool)GetValue(ExportIFCProperty);
            set => SetValue(ExportIFCProperty, value);
        }
        public bool ExportXray
        {
            get => (bool)GetValue(ExportXrayProperty);
            set => SetValue(ExportXrayProperty, value);
        }
        public bool Mirror
        {
            get => (bool)GetValue(MirrorProperty);
            set => SetValue(MirrorProperty, value);
        }
        public bool ExecuteRoutines
        {
            get => (bool)GetValue(ExecuteRoutinesProperty);
            set => SetValue(ExecuteRoutinesProperty, value);
        }
        public bool IsPreviewSolve
        {
            get => (bool)GetValue(IsPreviewSolveProperty);
            set => SetValue(IsPreviewSolveProperty, value);
        }
        public ObservableCollection<RevitProjectFile> ProjectFiles
        {
            get => (ObservableCollection<RevitProjectFile>)GetValue(ProjectFilesProperty);
            set => SetValue(ProjectFilesProperty, value);
        }
        public ucSelectOptions SelOptsControl
        {
            get => (ucSelectOptions)GetValue(SelOptsControlProperty);
            set => SetValue(SelOptsControlProperty, value);
        }
        public bool IsAuthorized
        {
            get => (bool)GetValue(IsAuthorizedProperty);
            set => SetValue(IsAuthorizedProperty, value);
        }
        public bool CloudModel
        {
            get => (bool)GetValue(CloudModelProperty);
            set => SetValue(CloudModelProperty, value);
        }
        public string MirrorToolTip
        {
            get => (string)GetValue(MirrorToolTipProperty);
            set => SetValue(MirrorToolTipProperty, value);
        }
        public bool IsEnableNewMirrorPostCommand
        {
            get => (bool)GetValue(IsEnableNewMirrorPostCommandProperty);
            set => SetValue(IsEnableNewMirrorPostCommandProperty, value);
        }

        private void Mirror_Click(object? sender, System.Windows.RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(SolveProject)}.{nameof(Mirror_Click)}");
            // Mirror toggling is handled by the option selector control; this window only forwards
            // the click.
            ucSelOpts.Mirror_Click(sender, e);
        }
        private void ucSelOpts_OptionSelectionsChanged(object? sender, EventArgs e)
        {
            Logger.LogDebug($"{nameof(SolveProject)}.{nameof(ucSelOpts_OptionSelectionsChanged)}");
            // Flattens the selections of every option group into one list so each project file's
            // rule is tested against the same set.
            var OptSels = new List<OptSel>();
            foreach (var og in ucSelOpts.OptGroups)
            {
                foreach (var os in og.GetSelOpts(false))
                    OptSels.Add(os);
            }
            // ALWAYS is added every time and MIRROR only while Mirror is true, so rules can test
            // these names alongside the real selections.
            OptSels.Add(new OptSel("ALWAYS", "", false));
            if(Mirror)
                OptSels.Add(new OptSel("MIRROR", "", false));

            foreach(var item in ProjectFiles)
            {
                // A local file that is missing on disk is disabled straight away; cloud models
                // skip the file check.
                if(!item.IsCloudModel && !item.FileExists)
                {
                    item.IsEnabled = false;
                    continue;
                }

                // A file whose solved copy or central file is open is disabled whatever its rule
                // says.
                if(!item.IsSolvedFileOpen && !item.IsCentralFileOpen)
                {
                    // A null or empty rule enables the file unconditionally. Otherwise
                    // OptionRule.SolveRule decides, for example a rule that names MIRROR against a
                    // list built while Mirror is false.
                    if(string.IsNullOrEmpty(item.Rule))
                    {
                        item.IsEnabled = true;
                    }
                    else
                    {
                        item.IsEnabled = OptionRule.SolveRule(OptSels, item.Rule);
                    }
                }
                else
                {
                    item.IsEnabled = false;
                }
            }
        }

        /// <summary>
        /// Each read of this property builds a new RelayCommand around the two methods below.
        /// </summary>
        public ICommand OkCommand => new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
        /// <summary>
        /// Besides answering, this sets ErrorMessage as a side effect. With project files shown, it
        /// returns true at the first checked item and clears the message. If none of, say, three
        /// files is checked, it shows the selection prompt and returns false. That replaces any
        /// rule-error warning set by the constructor. With project files hidden, the message is
        /// left untouched.
        /// </summary>
        private bool OkCommand_CanExecute(object? obj)
        {
            if(ShowProjectFiles)
            {
                foreach (var item in ProjectFiles)
                {
                    if(item.IsChecked)
                    {
                        ErrorMessage = "";
                        return true;
                    }
                }
                ErrorMessage = $"Please select project file(s).";
                return false;
            }
            else
            {
                return true;
            }
        }
        private void OkCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(SolveProject)}.{nameof(OkCommand_Execute)}");
            // OK is the only path that sets DialogResult. Cancel closes without it, so a modal
            // ShowDialog call returns false in that case.
            DialogResult = true;
            isCanceled = false;
            Close();
        }
        public ICommand CancelCommand => new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
        private bool CancelCommand_CanExecute(object? obj)
        {
            return true;
        }
        private void CancelCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(SolveProject)}.{nameof(CancelCommand_Execute)}");
            isCanceled = true;
            Close();
        }
        public ICommand CheckAllProjectFilesCommand => new RelayCommand(CheckAllProjectFilesCommand_Execute, CheckAllProjectFilesCommand_CanExecute);
        private bool CheckAllProjectFilesCommand_CanExecute(object? obj)
        {
            return true;
        }
        private void CheckAllProjectFilesCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(SolveProject)}.{nameof(CheckAllProjectFilesCommand_Execute)}");
            // Only enabled files are checked, so files disabled by a missing file, an open file or
            // a failing rule stay as they are.
            foreach (var item in ProjectFiles)
            {
                if (item.IsEnabled)
                    item.IsChecked = true;
            }
        }
        public ICommand UncheckAllProjectFilesCommand => new RelayCommand(UncheckAllProjectFilesCommand_Execute, UncheckAllProjectFilesCommand_CanExecute);
        private bool UncheckAllProjectFilesCommand_CanExecute(object? obj)
        {
            return true;
        }
        private void UncheckAllProjectFilesCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(SolveProject)}.{nameof(UncheckAllProjectFilesCommand_Execute)}");
            // Unlike check-all, this clears every file, including disabled ones.
            foreach (var item in ProjectFiles)
                item.IsChecked = false;
        }
        public SolveProject(Document _doc, int _NumErrors)
        {
            // Must run first: the named controls ucSelOpts and cbSolveRoutines used below are
            // created here.
            this.InitializeComponent();
            doc = _doc;

            ProjectFiles = new ObservableCollection<RevitProjectFile>();

            IsXrayInstalled = SettingTools.IsXrayInstalled();

            // Authorization here means only that a current token exists; the token's validity is
            // not checked.
            IsAuthorized = (TokenHandler.CurrentToken != null);

            // Loaded once and used both for the routine check and as the option selector's
            // settings.
            string lspecXML = GarbeRenDefaults.GetGarbeRenXML(doc);
            bool IsSolveRoutinesEnabled = false;
            // The loop stops at the first enabled routine. The solve-routines checkbox stays
            // disabled when there are no routines or none of them is enabled.
            foreach(var rt in SettingTools.GetSolveRoutines(lspecXML))
            {
                if(rt.IsEnabled)
                {
                    IsSolveRoutinesEnabled = true;
                    break;
                }
            }
            cbSolveRoutines.IsEnabled = IsSolveRoutinesEnabled;

            // For example, _NumErrors = 3 gives "Warning: (3) option rule errors found in
            // project."; zero or a negative count clears the message.
            if (_NumErrors > 0)
                ErrorMessage =  $"Warning: ({_NumErrors}) option rule errors found in project.";
            else
                ErrorMessage = "";

            // The selector receives the XML before it is exposed through SelOptsControl and given
            // its platform.
            ucSelOpts.lspecFile = lspecXML;
            SelOptsControl = ucSelOpts;
            SelOptsControl.Platform = GarbeRenPlatform.Revit;

            // Set last, so bindings resolve against properties that are already initialized.
            DataContext = this;        
        }
    }
}
