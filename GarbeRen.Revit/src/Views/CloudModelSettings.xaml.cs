/*
 * A WPF dialog that collects a workspace folder, a project folder relative to it and a few
 * options, and binds its XAML to itself. The folder buttons fill the two paths, and after each
 * choice the project's garberen.xml, if one exists, is read to refresh the disable-backup flag.
 * The OK button is enabled only while OkCommand_CanExecute passes its path checks, and any reason
 * for failing shows in ErrorMessage. OK and Cancel set DialogResult and close the window. Every
 * existence check goes through an IFileSystem that defaults to the real file system unless the
 * constructor is given another.
 */
using System;
using GarbeRen.Revit.Helpers;
using System.IO;
using System.IO.Abstractions;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using GarbeRen.Common;
using static GarbeRen.Common.GarbeRenXml;
using System.Windows.Forms;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for CloudModelSettings.xaml
    /// </summary>
    public partial class CloudModelSettings : Window
    {
        /// <summary>
        /// Used for every directory and file existence check in this window. It is assigned in the
        /// constructor, so callers can pass their own implementation.
        /// </summary>
        private IFileSystem _fileSystemProvider;

        /// <summary>
        /// Filled by OkCommand_CanExecute with the reason the OK button is disabled, and set to an
        /// empty string once all checks pass.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register(nameof(ErrorMessage), typeof(string), typeof(CloudModelSettings));

        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }

        /// <summary>
        /// The absolute base folder. ProjectFolder is resolved by appending it directly to this
        /// string.
        /// </summary>
        public static readonly DependencyProperty WorkspaceLocationProperty =
            DependencyProperty.Register(nameof(WorkspaceLocation), typeof(string), typeof(CloudModelSettings));
    
        public string WorkspaceLocation
        {
            get { return (string)GetValue(WorkspaceLocationProperty); }
            set { SetValue(WorkspaceLocationProperty, value); }
        }

        /// <summary>
        /// Only an OK result from the folder dialog changes anything, so cancelling keeps the
        /// previous workspace. Errors, including ones from reading garberen.xml, are shown and
        /// logged instead of propagating out of the click handler.
        /// </summary>
        private void WorkspaceLocation_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CloudModelSettings)}.{nameof(WorkspaceLocation_Click)}");
            var folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog();
            try
            {
                if (folderBrowserDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    this.WorkspaceLocation = folderBrowserDialog.SelectedPath;

                    // Changing the workspace moves the folder that ProjectFolder points to, so the
                    // disable-backup flag is reloaded from that folder's garberen.xml.
                    this.GetDocsDisableBackupGarberenXMLSettings();
                }
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("setting workspace location");
                Logger.LogError(nameof(this.WorkspaceLocation_Click), ex);
            }
        }

        public string ProjectFolder
        {
            get { return (string)GetValue(ProjectFolderProperty); }
            set { SetValue(ProjectFolderProperty, value); }
        }

        public static readonly DependencyProperty ProjectFolderProperty =
            DependencyProperty.Register(nameof(ProjectFolder), typeof(string), typeof(CloudModelSettings));

        /// <summary>
        /// Set once in the constructor to the user's profile folder.
        /// </summary>
        public string UserNameFolderPath
        {
            get { return (string)GetValue(UserNameFolderPathProperty); }
            set { SetValue(UserNameFolderPathProperty, value); }
        }

        public static readonly DependencyProperty UserNameFolderPathProperty =
            DependencyProperty.Register(nameof(UserNameFolderPath), typeof(string), typeof(CloudModelSettings));

        /// <summary>
        /// A registered bool with no default metadata, so it starts as false.
        /// </summary>
        public bool IsKeepInTempFolder
        {
            get { return (bool)GetValue(IsKeepInTempFolderProperty); }
            set { SetValue(IsKeepInTempFolderProperty, value); }
        }

        public static readonly DependencyProperty IsKeepInTempFolderProperty =
            DependencyProperty.Register(nameof(IsKeepInTempFolder), typeof(bool), typeof(CloudModelSettings));

        public bool DisableBackupGarberenXML
        {
            get { return (bool)GetValue(DisableBackupGarberenXMLProperty); }
            set { SetValue(DisableBackupGarberenXMLProperty, value); }
        }

        /// <summary>
        /// Starts as false and is overwritten from garberen.xml whenever a folder choice leads to
        /// an existing project file.
        /// </summary>
        public static readonly DependencyProperty DisableBackupGarberenXMLProperty =
            DependencyProperty.Register(nameof(DisableBackupGarberenXML), typeof(bool), typeof(CloudModelSettings)); 

        private void ProjectFolder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CloudModelSettings)}.{nameof(ProjectFolder_Click)}");
            var folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog();
            try
            {
                // The dialog opens at the current combined folder only when one of the two parts
                // is set. An invalid combination makes GetFullPath throw, and the catch below
                // shows the error.
                if (!string.IsNullOrEmpty(this.WorkspaceLocation + this.ProjectFolder))
                    folderBrowserDialog.SelectedPath = Path.GetFullPath(this.WorkspaceLocation + this.ProjectFolder);
                if (folderBrowserDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    // The chosen absolute folder is stored as a path relative to the workspace,
                    // with a backslash appended to the workspace as the base. OkCommand_CanExecute
                    // later checks this stored form.
                    this.ProjectFolder = GarbeRen.Common.Tools.GetRelativePath(folderBrowserDialog.SelectedPath, this.WorkspaceLocation + '\\');

                    this.GetDocsDisableBackupGarberenXMLSettings();
                }
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("setting project folder");
                Logger.LogError(nameof(this.ProjectFolder_Click), ex);
            }
        }

        /// <summary>
        /// Loads the project's garberen.xml and copies its disable-backup option into the checkbox.
        /// If the project folder or the file is missing, the checkbox keeps its current value
        /// rather than being reset.
        /// </summary>
        private void GetDocsDisableBackupGarberenXMLSettings()
        {
            // Called after every folder change. Path.GetFullPath can throw on a bad combination,
            // and the calling click handler catches that.
            Logger.LogDebug($"{nameof(CloudModelSettings)}.{nameof(GetDocsDisableBackupGarberenXMLSettings)}");
            var projectFolder = new DirectoryInfo(Path.GetFullPath(this.WorkspaceLocation + this.ProjectFolder));
            if (_fileSystemProvider.Directory.Exists(projectFolder.FullName))
            {
                var docsGarberenFile = Path.GetFullPath(WorkspaceLocation + ProjectFolder) + "\\garberen.xml";
                var docsGarberenFileInfo = new FileInfo(docsGarberenFile);
                if (_fileSystemProvider.File.Exists(docsGarberenFileInfo.FullName))
                {
                    // The shared state service is pointed at this project file before the setting
                    // is read from it.
                    garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(docsGarberenFile);
                    this.DisableBackupGarberenXML = GetAutodeskDocsDisableBackupGarberenXMLSettings(docsGarberenFileInfo.FullName, true);
                }
            }
        }

        /// <summary>
        /// Each read of this property builds a new RelayCommand. Its CanExecute runs the validation
        /// below, so the OK button's enabled state follows those checks.
        /// </summary>
        public ICommand OkCommand
        {
            get
            {
                return new RelayCommand(
                    param => OkCommand_Execute(),
                    param => OkCommand_CanExecute()
                    );
            }
        }

        /// <summary>
        /// The checks run in a fixed order: both paths are set, the workspace exists, the project
        /// folder has the right prefix, and the combined folder exists. The first failure writes
        /// its message and returns false. Because WPF re-queries CanExecute, this method also
        /// refreshes ErrorMessage as the user edits.
        /// </summary>
        private bool OkCommand_CanExecute()
        {
            try
            {
                if (string.IsNullOrEmpty(this.WorkspaceLocation) || string.IsNullOrEmpty(this.ProjectFolder))
                {
                    this.ErrorMessage = "Workspace Location and Project Folder must be set.";
                    return false;
                }

                // The DirectoryInfo is used only to show the full path in the error message, while
                // the existence check uses the raw string.
                var workspaceLocation = new DirectoryInfo(this.WorkspaceLocation);
                if (!_fileSystemProvider.Directory.Exists(this.WorkspaceLocation))
                {
                    this.ErrorMessage = $"Workspace Location '{workspaceLocation.FullName}' does not exist.";
                    return false;
                }

                // For example, ".\\docs" passes and "docs" fails. A one-character value such as
                // "d" skips this check and goes on to the existence test.
                if (this.ProjectFolder.Length >= 2 && this.ProjectFolder.Substring(0, 2) != ".\\")
                {
                    this.ErrorMessage = $"Project folder must begin with '.\\' and be a subdirectory of workspace location.";
                    return false;
                }

                // The project folder is checked as the full path of the plain string
                // WorkspaceLocation + ProjectFolder.
                var projectFolder = new DirectoryInfo(Path.GetFullPath(this.WorkspaceLocation + this.ProjectFolder));
                if (!_fileSystemProvider.Directory.Exists(projectFolder.FullName))
                {
                    this.ErrorMessage = $"Project folder '{projectFolder.FullName}' does not exist.";
                    return false;
                }
                this.ErrorMessage = "";

                return true;
            }
            catch (Exception ex)
            {
                // Any exception from building the paths, such as illegal characters, is shown to
                // the user as the message and logged as a warning. The OK button then stays
                // disabled.
                this.ErrorMessage = ex.Message;
                Logger.LogWarning(ex);
                return false;
            }
        }

        private void OkCommand_Execute()
        {
            Logger.LogDebug($"{nameof(CloudModelSettings)}.{nameof(OkCommand_Execute)}");
            // Setting DialogResult makes ShowDialog return true to the code that opened the
            // window.
            DialogResult = true;
            Close();
        }

        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(
                    param => CancelCommand_Execute(),
                    param => CancelCommand_CanExecute()
                    );
            }
        }

        /// <summary>
        /// Cancel is always available, so the dialog can be closed even when the paths are invalid.
        /// </summary>
        private bool CancelCommand_CanExecute()
        {
            return true;
        }

        private void CancelCommand_Execute()
        {
            Logger.LogDebug($"{nameof(CloudModelSettings)}.{nameof(CancelCommand_Execute)}");
            DialogResult = false;
            Close();
        }

        /// <summary>
        /// InitializeComponent runs first so the XAML elements exist. Setting DataContext to the
        /// window then lets the bindings reach these dependency properties and commands. A null
        /// fileProvider keeps the real file system.
        /// </summary>
        public CloudModelSettings(IFileSystem fileProvider = null)
        {
            InitializeComponent();
            // Path.Combine with a single argument returns that path unchanged.
            this.UserNameFolderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile));
            this.DataContext = this;
            _fileSystemProvider = new System.IO.Abstractions.FileSystem();
            if (fileProvider != null)
                _fileSystemProvider = fileProvider;
        }
    }
}
