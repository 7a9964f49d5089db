/*
 * A WPF dialog edits a working copy of one project-file entry, `tmpProjectFile`, and binds to
 * itself through DataContext. The entry is filled one of two ways: picking a local .rvt in the
 * garberen file's folder, which clears the cloud ids, or picking a cloud model from the hub
 * browser, which fills them in. The rule text is edited in `RuleBuilder` and normalized on OK. The
 * caller must set `lspecFile` and `tmpProjectFile` before showing the window, since the handlers
 * and the OK validation read both.
 */
using Autodesk.Revit.UI.Macros;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using Microsoft.Win32;
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Shapes;
using System.Windows.Threading;

namespace GarbeRen.Revit.Views
{
    public partial class EditProjectFile : Window
    {
        
        /// <summary>
        /// Path of the garberen file. It must be set before any click, because the local picker and
        /// the rule builder both build on it.
        /// </summary>
        public string lspecFile;
        
        /// <summary>
        /// Registered as a dependency property so bound error text refreshes each time
        /// `OkCommand_CanExecute` rewrites it.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage",
            typeof(string), typeof(EditProjectFile), new PropertyMetadata());
        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { this.SetValue(ErrorMessageProperty, value); }
        }
        public static readonly DependencyProperty OriginalProjectFileProperty = DependencyProperty.Register(
            "OriginalProjectFile", typeof(RevitProjectFile), typeof(EditProjectFile), new PropertyMetadata());
        public RevitProjectFile OriginalProjectFile
        {
            get { return (RevitProjectFile)base.GetValue(OriginalProjectFileProperty); }
            set { base.SetValue(OriginalProjectFileProperty, value); }
        }
        /// <summary>
        /// The working copy that every handler edits; it must be non-null before the window is
        /// shown, because command evaluation dereferences it.
        /// </summary>
        public static readonly DependencyProperty tmpProjectFileProperty = DependencyProperty.Register(
            "tmpProjectFile", typeof(RevitProjectFile), typeof(EditProjectFile), new PropertyMetadata());
        public RevitProjectFile tmpProjectFile
        {
            get { return (RevitProjectFile)base.GetValue(tmpProjectFileProperty); }
            set { base.SetValue(tmpProjectFileProperty, value); }
        }
        
        private void FileName_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(FileName_Click)}");
            // The garberen file's folder is both the dialog's starting folder and the only folder
            // accepted below; `FileInfo` throws if `lspecFile` is null.
            FileInfo insFile = new FileInfo(lspecFile);
            System.Windows.Forms.OpenFileDialog openFileDialog = new System.Windows.Forms.OpenFileDialog();
            openFileDialog.Filter = "Project Files (*.rvt)|*.rvt";
            openFileDialog.InitialDirectory = insFile.DirectoryName;
            if (openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                //File name must not include the extension.
                FileInfo lspecFile = new FileInfo(openFileDialog.FileName);
                // Only files in the same folder as the garberen file are accepted, and letter case
                // is ignored in the comparison. The entry keeps just the bare name, so
                // "C:\Lots\Plan A.rvt" is stored as "Plan A".
                if (lspecFile.DirectoryName.ToLower() == insFile.DirectoryName.ToLower())
                {
                    tmpProjectFile.FileName = System.IO.Path.GetFileNameWithoutExtension(openFileDialog.FileName);
                    // Choosing a local file drops any cloud model ids left from an earlier cloud
                    // pick, so the entry no longer points at that model.
                    ClearCloudModelData();
                }
                else
                {
                    MessageBox.Show("Project files must be in same direcotry as garberen.xml file.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                    // Blanking the name keeps OK disabled with "File Name cannot be empty." until
                    // a file from the right folder is picked.
                    tmpProjectFile.FileName = "";
                }
                
            }
            
        }
        private void RuleBuilder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(RuleBuilder_Click)}");
            RuleBuilder wndRuleBuilder = new RuleBuilder(lspecFile);
            // The builder starts from the current rule parsed against the garberen file; the rule
            // is replaced only when the builder returns true, so cancelling leaves it unchanged.
            wndRuleBuilder.Rule = new OptRule(lspecFile, tmpProjectFile.Rule);
            // All option groups from the garberen file are offered to the builder.
            wndRuleBuilder.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);
            if (wndRuleBuilder.ShowDialog() == true) tmpProjectFile.Rule = wndRuleBuilder.Rule.GetRuleString();
        }
        #region "Commands"
        private void Ok()
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(Ok)}");
            // Re-parsing and writing back `GetRuleString` stores the rule in the form `OptRule`
            // produces, even if the user typed it by hand.
            OptRule rule = new OptRule(lspecFile, tmpProjectFile.Rule);
            tmpProjectFile.Rule = rule.GetRuleString();
            this.DialogResult = true;
            this.Close();
        }
        private void ClearCloudModelData()
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(ClearCloudModelData)}");
            tmpProjectFile.ProjectId = string.Empty;
            tmpProjectFile.FolderId = string.Empty;
            tmpProjectFile.RevitProjectGuid = string.Empty;
            tmpProjectFile.RevitModelGuid = string.Empty;
        }
        public ICommand OkCommand
        {
            // A new `RelayCommand` is built on each get. The parameter is cast straight to
            // `OptSel`, so the binding must pass an `OptSel` or null.
            get { return new RelayCommand(param => OkCommand_Execute((OptSel)param), param => OkCommand_CanExecute(param)); }
        }
        private bool OkCommand_CanExecute(object obj)
        {
            // The check sets `ErrorMessage` as a side effect. The name is checked first, so a rule
            // error is only reported once a name exists.
            if (string.IsNullOrEmpty(tmpProjectFile.FileName))
            {
                ErrorMessage = "File Name cannot be empty.";
                return false;
            }
            OptRule rule = new OptRule(lspecFile, tmpProjectFile.Rule);
            // `ValidRule` hands back an offending part, or null when the rule is valid. For a part
            // whose DisplayText is "AND", the message becomes "Rule error near ' AND '".
            RulePart invalidPart = rule.ValidRule(lspecFile);
            if (invalidPart != null)
            {
                ErrorMessage = "Rule error near ' " + invalidPart.DisplayText + " '";
                return false;
            }
            // Clearing the message on success removes any earlier error text from the view.
            ErrorMessage = "";
            return true;
        }
        
        private void OkCommand_Execute(OptSel sel)
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(OkCommand_Execute)}");
            Ok();
        }
        public ICommand CancelCommand
        {
            get { return new RelayCommand(param => CancelCommand_Execute((OptSel)param), param => CancelCommand_CanExecute(param)); }
        }
        /// <summary>
        /// Cancel is always enabled, whatever the entry holds.
        /// </summary>
        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }
        private void CancelCommand_Execute(OptSel sel)
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(CancelCommand_Execute)}");
            // Closing without setting DialogResult makes `ShowDialog` return false, so the caller
            // treats the edit as cancelled.
            this.Close();
        } 
        #endregion
        public EditProjectFile()
        {
            InitializeComponent();
            ErrorMessage = "";
            // Binding to the window itself lets the XAML reach the commands, `ErrorMessage` and
            // `tmpProjectFile` directly.
            this.DataContext = this;
        }
        #region "Cloud Model"
        public ICommand SelectCloudModelCommand
        {
            get { return new RelayCommand(param => SelectCloudModelCommand_Execute(), param => SelectCloudModelCommand_CanExecute()); }
        }
        private bool SelectCloudModelCommand_CanExecute()
        {
			// Both cloud commands stay disabled until a token exists.
			if (TokenHandler.CurrentToken == null) return false;
			return true;
		}
        private void SelectCloudModelCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(SelectCloudModelCommand_Execute)}");
            var model = new GarbeRen.Revit.ViewModels.HubsBrowserViewModel(true, null);
            // The browser is filtered to show Revit cloud models only.
            model.FilterItemType = GarbeRen.Revit.AutoDesk_Platform_Services.Models.APSFileType.Revit_CloudModel;
            // If `APSTools` reports an error, the method returns before the browser opens and the
            // entry is untouched.
            if (APSTools.IsError()) return;
            var browser = new GarbeRen.Revit.Views.HubsBrowser(model);
            if (browser.ShowDialog() == true)
            {
                // The selection is cast to `APSRevitCloudModel`. Its name is stored without
                // extension, as for local files, and all four ids are copied so a later refresh
                // can find it.
                APSRevitCloudModel cm = (APSRevitCloudModel)model.SelItem;
                tmpProjectFile.FileName = cm.NameWithoutExtension;
                tmpProjectFile.ProjectId = cm.ProjectId;
                tmpProjectFile.FolderId = cm.FolderId;
                tmpProjectFile.RevitProjectGuid = cm.ProjectGuid;
                tmpProjectFile.RevitModelGuid = cm.ModelGuid;
            }
        }
        
        public ICommand RefreshCloudModelCommand
        {
            get { return new RelayCommand(param => RefreshCloudModelCommand_Execute(), param => RefreshCloudModelCommand_CanExecute()); }
        }
        private bool RefreshCloudModelCommand_CanExecute()
        {
			if (TokenHandler.CurrentToken == null) return false;
			return true;
		}
        private void RefreshCloudModelCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditProjectFile)}.{nameof(RefreshCloudModelCommand_Execute)}");
            // Each hub is asked for the stored project id, and the first hub that returns the
            // project ends the search. If no hub has it, the names stay as they were and no error
            // is shown.
            var hubs = APSTools.GetAPSHubs();
            foreach (var hub in hubs)
            {
                var project = APSTools.GetAPSProject(hub.Id, tmpProjectFile.ProjectId);
                if (project != null)
                {
                    tmpProjectFile.ProjectName = project.Name;
                    var folder = APSTools.GetAPSFolder(hub.Id, project.Id, tmpProjectFile.FolderId);
                    // The folder name is updated only when the folder lookup succeeds; otherwise
                    // the old name stays.
                    if (folder != null) tmpProjectFile.FolderName = folder.Name;
                    // Any error collected during this hub's lookups is shown once, before the loop
                    // stops.
                    APSTools.ShowErrorMessage();
                    break;
                }
            }
        }
        #endregion
    }
}
