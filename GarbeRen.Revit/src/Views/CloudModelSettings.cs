/*
 * A WPF dialog that collects a workspace folder, a project folder relative to it and two flags,
 * each held in a dependency property and bound with the window itself as DataContext. The folder
 * buttons open a Windows Forms folder picker. After each pick, DisableBackupGarberenXML is
 * refreshed from a garberen.xml file in the combined folder, if one exists. The OK command stays
 * disabled until validation passes, and every validation run rewrites ErrorMessage. OK and Cancel
 * set DialogResult and close the window.
 */
using System;
using System.Windows;
using GarbeRen.Revit.Helpers;
using System.IO.Abstractions;
using System.IO;
using System.Windows.Controls;
using System.Windows.Input;
using File = System.IO.File;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
	public partial class CloudModelSettings : Window
	{
		/// <summary>
		/// Directory and file existence checks go through this abstraction, while paths are still
		/// built with System.IO directly.
		/// </summary>
		private IFileSystem _fileSystemProvider;

		public CloudModelSettings(IFileSystem fileProvider = null)
		{
			InitializeComponent();
			// Path.Combine is given only one argument, so the result is the user profile folder
			// unchanged.
			UserNameFolderPath = Path.Combine(
					Environment.GetFolderPath(Environment.SpecialFolder.UserProfile));
			// Bindings resolve against this window's own dependency properties.
			DataContext = this;
			_fileSystemProvider = new FileSystem();
			// A caller-supplied file system replaces the default real one, so existence checks can
			// be redirected.
			if (fileProvider != null) _fileSystemProvider = fileProvider;
		}

		public string ErrorMessage
		{
			get => (string)GetValue(ErrorMessageProperty);
			set => SetValue(ErrorMessageProperty, value);
		}
		/// <summary>
		/// Written by OkCommand_CanExecute. An empty string means the inputs are valid.
		/// </summary>
		public static readonly DependencyProperty ErrorMessageProperty =
				DependencyProperty.Register(nameof(ErrorMessage), typeof(string), typeof(CloudModelSettings));

		public string WorkspaceLocation
		{
			get => (string)GetValue(WorkspaceLocationProperty);
			set => SetValue(WorkspaceLocationProperty, value);
		}
		public static readonly DependencyProperty WorkspaceLocationProperty =
				DependencyProperty.Register(nameof(WorkspaceLocation), typeof(string), typeof(CloudModelSettings));

		public string ProjectFolder
		{
			get => (string)GetValue(ProjectFolderProperty);
			set => SetValue(ProjectFolderProperty, value);
		}
		public static readonly DependencyProperty ProjectFolderProperty =
				DependencyProperty.Register(nameof(ProjectFolder), typeof(string), typeof(CloudModelSettings));


		public string UserNameFolderPath
		{
			get => (string)GetValue(UserNameFolderPathProperty);
			set => SetValue(UserNameFolderPathProperty, value);
		}
		public static readonly DependencyProperty UserNameFolderPathProperty =
				DependencyProperty.Register(nameof(UserNameFolderPath), typeof(string), typeof(CloudModelSettings));

		public bool IsKeepInTempFolder
		{
			get => (bool)GetValue(IsKeepInTempFolderProperty);
			set => SetValue(IsKeepInTempFolderProperty, value);
		}
		public static readonly DependencyProperty IsKeepInTempFolderProperty =
				DependencyProperty.Register(nameof(IsKeepInTempFolder), typeof(bool), typeof(CloudModelSettings));

		/// <summary>
		/// Refreshed from garberen.xml after either folder is picked. Otherwise it keeps its
		/// current value.
		/// </summary>
		public bool DisableBackupGarberenXML
		{
			get => (bool)GetValue(DisableBackupGarberenXMLProperty);
			set => SetValue(DisableBackupGarberenXMLProperty, value);
		}
		public static readonly DependencyProperty DisableBackupGarberenXMLProperty =
			DependencyProperty.Register(nameof(DisableBackupGarberenXML), typeof(bool), typeof(CloudModelSettings));

		private void WorkspaceLocation_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug($"{ClassMethodName.GetCurrentClass()}.{ClassMethodName.GetCurrentMethod()}");
			System.Windows.Forms.FolderBrowserDialog folderSelect = new System.Windows.Forms.FolderBrowserDialog();

			try
			{
				// If the picker is cancelled, nothing changes.
				if (folderSelect.ShowDialog() == System.Windows.Forms.DialogResult.OK)
				{
					WorkspaceLocation = folderSelect.SelectedPath;
					// Changing the workspace changes the combined project path, so the setting is
					// read again.
					GetDocsDisableBackupGarberenXMLSettings();
				}
			}
			catch (Exception ex)
			{
				// Failures are shown to the user and logged, and the dialog stays open.
				ProjectData.SetProjectError(ex);
				var exception = ex;
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("setting workspace location");
				Logger.LogError(nameof(WorkspaceLocation_Click), exception);
				ProjectData.ClearProjectError();
			}
		}

		private void ProjectFolder_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug($"{ClassMethodName.GetCurrentClass()}.{ClassMethodName.GetCurrentMethod()}");
			System.Windows.Forms.FolderBrowserDialog folderSelect = new System.Windows.Forms.FolderBrowserDialog();

			try
			{
				// The two values are concatenated with no separator, so ProjectFolder is expected
				// to begin with ".\". For example, "C:\Work\" plus ".\Proj" resolves to
				// "C:\Work\Proj". If both values are still empty, GetFullPath receives an empty
				// string and throws, and the catch below handles it.
				folderSelect.SelectedPath = Path.GetFullPath(WorkspaceLocation + ProjectFolder);
				if (folderSelect.ShowDialog() == System.Windows.Forms.DialogResult.OK)
				{
					ProjectFolder = Common.Tools.GetRelativePath(folderSelect.SelectedPath, WorkspaceLocation + @"\");
					GetDocsDisableBackupGarberenXMLSettings();
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				var exception = ex;
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("setting project folder");
				Logger.LogError(nameof(ProjectFolder_Click), exception);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// The setting is read only when both the project folder and its garberen.xml exist.
		/// Otherwise DisableBackupGarberenXML keeps whatever value it already had.
		/// </summary>
		private void GetDocsDisableBackupGarberenXMLSettings()
		{
			Logger.LogDebug($"{ClassMethodName.GetCurrentClass()}.{ClassMethodName.GetCurrentMethod()}");
			// The folder is checked before the file, so a missing project folder leaves the
			// setting untouched.
			var projectFolder = new System.IO.DirectoryInfo(System.IO.Path.GetFullPath(WorkspaceLocation + ProjectFolder));
			if (_fileSystemProvider.Directory.Exists(projectFolder.FullName))
			{
				// check if the project folder holds a garberen.xml file
				var autodeskDocsPath = System.IO.Path.GetFullPath(WorkspaceLocation + ProjectFolder) + @"\garberen.xml";
				var autodeskDocsFile = new System.IO.FileInfo(autodeskDocsPath);
				if (_fileSystemProvider.File.Exists(autodeskDocsFile.FullName))
				{
					// The data access is initialized with this file's path before the setting is
					// read from it.
					Common.GarbeRenXml.garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(autodeskDocsPath);
					DisableBackupGarberenXML = Common.GarbeRenXml.GetAutodeskDocsDisableBackupGarberenXMLSettings(autodeskDocsFile.FullName, true);
				}
			}
		}

		public ICommand OkCommand
		{
			// A new command is created on every get. WPF re-queries CanExecute, which keeps
			// ErrorMessage current as the inputs change.
			get => new RelayCommand(a => OkCommand_Execute(), p => OkCommand_CanExecute());
		}

		private bool OkCommand_CanExecute()
		{
			try
			{
				// Checks run in order, and the first failing one sets the message shown to the
				// user.
				if (string.IsNullOrEmpty(WorkspaceLocation) || string.IsNullOrEmpty(ProjectFolder))
				{
					ErrorMessage = "Workspace Location and Project Folder must be set.";
					return false;
				}
	
				System.IO.DirectoryInfo workspaceDirectory = new System.IO.DirectoryInfo(WorkspaceLocation);
				if (!_fileSystemProvider.Directory.Exists(WorkspaceLocation))
				{
					ErrorMessage = "Workspace Location '" + workspaceDirectory.FullName + "' does not exist.";
					return false;
				}

				// The check runs only when the value has at least two characters, so a
				// one-character value skips it and goes straight to the existence check. Passing
				// false gives a case-sensitive binary comparison: "Proj" fails, while ".\Proj"
				// passes.
				if (ProjectFolder.Length >= 2 && Operators.CompareString(ProjectFolder.Substring(0, 2), ".\\", false) != 0)
				{
					ErrorMessage = "Project folder must begin with '.\\' and be a subdirectory of workspace location.";
					return false;
				}

				System.IO.DirectoryInfo projectDirectory = new System.IO.DirectoryInfo(System.IO.Path.GetFullPath(WorkspaceLocation + ProjectFolder));
				if (!_fileSystemProvider.Directory.Exists(projectDirectory.FullName))
				{
					ErrorMessage = "Project folder '" + projectDirectory.FullName + "' does not exist.";
					return false;
				}

				// Clears any earlier message once all checks pass.
				ErrorMessage = "";
				return true;
			}

			catch (Exception ex)
			{
				// An exception here, for example from GetFullPath on a malformed path, becomes the
				// shown message, and OK stays disabled.
				ProjectData.SetProjectError(ex);
				var exception = ex;
				ErrorMessage = exception.Message;
				Logger.LogWarning(exception);
				ProjectData.ClearProjectError();
				return false;
			}
		}

		private void OkCommand_Execute()
		{
			Logger.LogDebug($"{ClassMethodName.GetCurrentClass()}.{ClassMethodName.GetCurrentMethod()}");
			// The caller sees true from ShowDialog and can then read the bound properties.
			DialogResult = true;
			Close();
		}

		public ICommand CancelCommand
		{
			get => new RelayCommand(a => CancelCommand_Execute(), p => CancelCommand_CanExecute());
		}

		private bool CancelCommand_CanExecute()
		{
			// Cancel is always available, even while the inputs are invalid.
			return true;
		}

		private void CancelCommand_Execute()
		{
			Logger.LogDebug($"{ClassMethodName.GetCurrentClass()}.{ClassMethodName.GetCurrentMethod()}");
			DialogResult = false;
			Close();
		}
	}
}
