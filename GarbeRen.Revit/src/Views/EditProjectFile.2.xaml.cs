/*
 * A WPF dialog for editing one project-file entry: the caller sets lspecFile and tmpProjectFile,
 * the user picks either a local .rvt file or a cloud model, edits the entry's rule in the rule
 * builder, and confirms or cancels. The window is its own DataContext, so XAML binds directly to
 * its dependency properties and command properties. Picking a local file clears the cloud
 * identifiers, while picking a cloud model fills them in. Refresh uses those stored identifiers to
 * look up the project and folder names. OkCommand's CanExecute validates the entry and sets
 * ErrorMessage as a side effect.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.ViewModels;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Input;

using Forms = System.Windows.Forms;

namespace GarbeRen.Revit.Views
{
    public partial class EditProjectFile : Window
    {
        /// <summary>
        /// Path of the spec file. Its directory anchors the file picker, and every OptRule and
        /// RuleBuilder receives it. It must be set before the click handlers run, because FileInfo
        /// rejects a null path.
        /// </summary>
        public string lspecFile;

        public EditProjectFile()
        {
            this.InitializeComponent();
            ErrorMessage = "";
            // Setting the window as its own DataContext lets bindings resolve ErrorMessage,
            // tmpProjectFile and the commands without a separate view model.
            this.DataContext = this;
        }
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditProjectFile));
        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }
        public static readonly DependencyProperty OriginalProjectFileProperty = DependencyProperty.Register("OriginalProjectFile", typeof(RevitProjectFile), typeof(EditProjectFile));
        public RevitProjectFile OriginalProjectFile
        {
            get { return (RevitProjectFile)GetValue(OriginalProjectFileProperty); }
            set { SetValue(OriginalProjectFileProperty, value); }
        }
        public static readonly DependencyProperty tmpProjectFileProperty = DependencyProperty.Register("tmpProjectFile", typeof(RevitProjectFile), typeof(EditProjectFile));
        /// <summary>
        /// The working copy that every handler writes into directly. The caller reads the result
        /// from it once ShowDialog returns true.
        /// </summary>
        public RevitProjectFile tmpProjectFile
        {
            get { return (RevitProjectFile)GetValue(tmpProjectFileProperty); }
            set { SetValue(tmpProjectFileProperty, value); }
        }
        void FileName_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(FileName_Click)}");

            FileInfo fi = new FileInfo(this.lspecFile);
            Forms.OpenFileDialog dialog = new Forms.OpenFileDialog();
            dialog.Filter = "Project Files (*.rvt)|*.rvt";
            dialog.InitialDirectory = fi.DirectoryName;

            if (dialog.ShowDialog() == Forms.DialogResult.OK)
            {
                FileInfo dfi = new FileInfo(dialog.FileName);
                // The directory comparison ignores case, so C:\Proj and c:\proj count as the same
                // folder. Only the name without extension is stored, so the entry stays relative
                // to the spec file's folder.
                if (dfi.DirectoryName.ToLower() == fi.DirectoryName.ToLower())
                {
                    this.tmpProjectFile.FileName = Path.GetFileNameWithoutExtension(dialog.FileName);
                    // A local file replaces any previously chosen cloud model, so the stale cloud
                    // identifiers are cleared.
                    ClearCloudModelData();
                }
                else
                {
                    MessageBox.Show("Project files must be in same direcotry as garberen.xml file.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                    // With an empty name, OkCommand_CanExecute returns false, so OK stays disabled
                    // until a valid file is chosen.
                    this.tmpProjectFile.FileName = "";
                }
            }
        }
        void RuleBuilder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(RuleBuilder_Click)}");

            Common.Views.RuleBuilder ruleBuilder = new Common.Views.RuleBuilder(lspecFile);
            // The builder starts from the current rule string. The edited rule is written back
            // only when the builder closes with true.
            ruleBuilder.Rule = new OptRule(lspecFile, this.tmpProjectFile.Rule);
            ruleBuilder.OptGroups = GarbeRenXml.GetOptGroups(lspecFile);

            if (ruleBuilder.ShowDialog() == true)
                tmpProjectFile.Rule = ruleBuilder.Rule.GetRuleString();
        }
        void Ok()
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(Ok)}");

            // Parsing the rule and serializing it again stores the rule in the form GetRuleString
            // produces, rather than in whatever text was typed.
            OptRule rule = new OptRule(lspecFile, tmpProjectFile.Rule);
            tmpProjectFile.Rule = rule.GetRuleString();
            // Setting DialogResult makes the caller's ShowDialog return true.
            this.DialogResult = true;
            this.Close();
        }
        void ClearCloudModelData()
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(ClearCloudModelData)}");

            tmpProjectFile.ProjectId = string.Empty;
            tmpProjectFile.FolderId = string.Empty;
            tmpProjectFile.RevitProjectGuid = string.Empty;
            tmpProjectFile.RevitModelGuid = string.Empty;
        }
        public ICommand OkCommand
        {
            get
            {
                // Each read of the property builds a new RelayCommand, so the command object holds
                // no state of its own.
                return new RelayCommand(
                param => this.OkCommand_Execute((OptSel)param),
                param => this.OkCommand_CanExecute(param));
            }
        }
        /// <summary>
        /// Besides enabling OK, this updates ErrorMessage every time WPF re-queries the command.
        /// The file-name check comes first, so a rule error is reported only once a name is
        /// present.
        /// </summary>
        bool OkCommand_CanExecute(object obj)
        {
            if (string.IsNullOrEmpty(tmpProjectFile.FileName))
            {
                this.ErrorMessage = "File Name cannot be empty.";
                return false;
            }
            OptRule rule = new OptRule(lspecFile, tmpProjectFile.Rule);
            // ValidRule returns the rule part that failed validation, or null when the whole rule
            // is valid.
            RulePart? rulePart = rule.ValidRule(lspecFile);
            if (rulePart != null)
            {
                this.ErrorMessage = "Rule error near ' " + rulePart.DisplayText + " '";
                return false;
            }
            else
            {
                this.ErrorMessage = "";
                return true;
            }
        }
        void OkCommand_Execute(OptSel? sel)
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(this.OkCommand_Execute)}");

            Ok();
        }
        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(
                param => this.CancelCommand_Execute((OptSel)param),
                param => this.CancelCommand_CanExecute(param));
            }
        }
        bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }
        /// <summary>
        /// Closing without setting DialogResult makes ShowDialog return false, which tells the
        /// caller to ignore tmpProjectFile.
        /// </summary>
        void CancelCommand_Execute(OptSel? sel)
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(this.CancelCommand_Execute)}");

            this.Close();
        }
        public ICommand SelectCloudModelCommand
        {
            get
            {
                return new RelayCommand(
                param => this.SelectCloudModelCommand_Execute(),
                param => this.SelectCloudModelCommand_CanExecute());
            }
        }
        /// <summary>
        /// Both cloud commands stay disabled until TokenHandler holds a token.
        /// </summary>
        bool SelectCloudModelCommand_CanExecute()
        {
            if (TokenHandler.CurrentToken == null)
                return false;
            else
                return true;
        }
        void SelectCloudModelCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(SelectCloudModelCommand_Execute)}");

            HubsBrowserViewModel viewModel = new HubsBrowserViewModel(true);
            viewModel.FilterItemType = APSFileType.Revit_CloudModel;
            // This check runs after the view model is built and before the browser opens, so a
            // reported APS error stops the flow without showing the browser.
            if (APSTools.IsError())
                return;
            HubsBrowser form = new HubsBrowser(viewModel);
            if (form.ShowDialog() == true)
            {
                // The cast relies on FilterItemType limiting the selectable items to Revit cloud
                // models.
                APSRevitCloudModel ccm = (APSRevitCloudModel)viewModel.SelItem;
                this.tmpProjectFile.FileName = ccm.NameWithoutExtension;
                this.tmpProjectFile.ProjectId = ccm.ProjectId;
                this.tmpProjectFile.FolderId = ccm.FolderId;
                this.tmpProjectFile.RevitProjectGuid = ccm.ProjectGuid;
                this.tmpProjectFile.RevitModelGuid = ccm.ModelGuid;
            }
        }
        public ICommand RefreshCloudModelCommand
        {
            get
            {
                return new RelayCommand(
                param => this.RefreshCloudModelCommand_Execute(),
                param => this.RefreshCloudModelCommand_CanExecute());
            }
        }
        bool RefreshCloudModelCommand_CanExecute()
        {
            if (TokenHandler.CurrentToken == null)
                return false;
            else
                return true;
        }
        void RefreshCloudModelCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(RefreshCloudModelCommand_Execute)}");

            // Every hub is searched for the stored project id. The first hub that returns the
            // project wins, and break stops the search. If no hub matches, the names stay
            // unchanged and no error message is shown.
            List<APSHub> hubs = APSTools.GetAPSHubs();
            foreach (APSHub hub in hubs)
            {
                APSProject? project = APSTools.GetAPSProject(hub.Id, tmpProjectFile.ProjectId);
                if (project != null)
                {
                    tmpProjectFile.ProjectName = project.Name;
                    // The folder is looked up only in the hub and project that matched. If it is
                    // not found, the old FolderName is kept.
                    APSFolder? folder = APSTools.GetAPSFolder(hub.Id, project.Id, tmpProjectFile.FolderId);
                    if (folder != null)
                        tmpProjectFile.FolderName = folder.Name;
                    // Any error collected during the project or folder lookups is shown only on
                    // this path, where a project was found.
                    APSTools.ShowErrorMessage();
                    break;
                }
            }
        }
    }
}
