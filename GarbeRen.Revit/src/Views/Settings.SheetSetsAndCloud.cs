/*
 * Command handlers for a settings window in three areas: pruning a post-LOT exclude list, managing
 * rows of LotJobSheetSet in a grid, and cloud work through Autodesk Platform Services (sign-in,
 * auto-login settings, model upload, version cleanup, folder selection and XML transfer). Each
 * ICommand property wires an Execute method to a CanExecute predicate, and most cloud commands are
 * enabled only while TokenHandler.CurrentToken is non-null. The handlers share the window's doc
 * and lspecFile, the selected SelHub, SelProject and SelFolder, and the static OAuthHandler.User.
 * Settings are persisted through SettingTools.SaveAppSetting or doc.Save.
 */
#pragma warning disable CA1416
using GarbeRen.Common;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using WpfAnimatedGif;
using MessageBox = System.Windows.MessageBox;
using System.Security.Cryptography;
using Autodesk.Windows;
using Autodesk.Revit.UI;
using Point = System.Windows.Point;

namespace GarbeRen.Revit.Views;

public partial class Settings : Window, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
{
	#region Post LOT Folder

	/// <summary>
	/// Removes the selected entries from PostLotExcludeFilesAndFolders, except Revit backup files,
	/// which are kept and trigger one warning afterwards. A backup is detected by stripping two
	/// extensions and matching the VB Like pattern "stem.####.rvt", where each # is one digit. For
	/// example, "Model.0001.rvt" drops ".rvt" to give "Model.0001", then ".0001" to give "Model",
	/// and "Model.####.rvt" matches, so the entry stays. "Model.rvt" gives the pattern "####.rvt",
	/// which does not match, so it is removed.
	/// </summary>
	private void RemovePostLotExcludeFilesAndFoldersCommand_Execute(object obj)
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(RemovePostLotExcludeFilesAndFoldersCommand_Execute)}");
		bool retVal = false;

		// With several items selected, removals go into a copy so the bound collection is not
		// changed while SelectedItems is being enumerated.
		if (lbPostLotExcludeFilesAndFolders.SelectedItems.Count > 1)
		{ 
			List<FileInfo> tempList = PostLotExcludeFilesAndFolders.ToList();
			int i = 0;
			// i tracks the position in SelectedItems, so SelectedItems[i] is the same entry as
			// item.
			foreach (FileInfo item in lbPostLotExcludeFilesAndFolders.SelectedItems)
			{
				string nameNoEx = "";
				if (item.Extension != "")
					nameNoEx = $"{Path.GetFileNameWithoutExtension(item.Name.Remove(item.Name.LastIndexOf(".")))}.";

				if (LikeOperator.LikeString(item.Name, nameNoEx + "####.rvt", CompareMethod.Binary))
					retVal = true;
				else
					tempList.Remove((FileInfo)lbPostLotExcludeFilesAndFolders.SelectedItems[i]);

				i++;
			}

			// The bound list is rebuilt from the survivors as new FileInfo instances, created from
			// their full paths.
			PostLotExcludeFilesAndFolders.Clear();
			foreach (FileInfo file in tempList)
				PostLotExcludeFilesAndFolders.Add(new FileInfo(file.FullName));
		}
		else
		{
			// This branch handles a single selection through SelectedItem and removes it directly
			// from the bound collection.
			string nameNoEx = "";
			FileInfo item = (FileInfo)lbPostLotExcludeFilesAndFolders.SelectedItem;
			if (item.Extension != "")
				nameNoEx = $"{Path.GetFileNameWithoutExtension(item.Name.Remove(item.Name.LastIndexOf(".")))}.";

			if (LikeOperator.LikeString(item.Name, nameNoEx + "####.rvt", CompareMethod.Binary))
				retVal = true;
			else
				PostLotExcludeFilesAndFolders.Remove((FileInfo)lbPostLotExcludeFilesAndFolders.SelectedItem);
		}

		if (retVal)
			System.Windows.MessageBox.Show("Revit backup files should be handled using the Revit Backup File(s) toggle", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
	}

	#endregion Post LOT Folder

	#region LotJobSheetSet

	/// <summary>
	/// Each command getter returns a new RelayCommand, pairing the Execute method with its
	/// CanExecute predicate.
	/// </summary>
	public ICommand AddLotJobSheetSetCommand
	{
		get { return new RelayCommand(_ => AddLotJobSheetSet_Execute(), AddLotJobSheetSet_CanExecute); }
	}
	private bool AddLotJobSheetSet_CanExecute(object obj)
	{
		return true;
	}
	private void AddLotJobSheetSet_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(AddLotJobSheetSet_Execute)}");
		AddLotJobSheetSet();
	}

	public ICommand EditLotJobSheetSetCommand
	{
		get { return new RelayCommand(_ => EditLotJobSheetSet_Execute(), EditLotJobSheetSet_CanExecute); }
	}
	/// <summary>
	/// Edit is enabled only when exactly one grid row is selected. Delete below uses the same rule.
	/// </summary>
	private bool EditLotJobSheetSet_CanExecute(object obj)
	{
		if (dgLotJobSheetSets.SelectedItem == null || dgLotJobSheetSets.SelectedItems.Count > 1)
			return false;

		return true;
	}
	private void EditLotJobSheetSet_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(EditLotJobSheetSet_Execute)}");
		EditLotJobSheetSet();
	}

	public ICommand DeleteLotJobSheetSetCommand
	{
		get { return new RelayCommand(_ => DeleteLotJobSheetSet_Execute(), DeleteLotJobSheetSet_CanExecute); }
	}
	private bool DeleteLotJobSheetSet_CanExecute(object obj)
	{
		if (dgLotJobSheetSets.SelectedItem == null || dgLotJobSheetSets.SelectedItems.Count > 1)
			return false;

		return true;
	}
	private void DeleteLotJobSheetSet_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(DeleteLotJobSheetSet_Execute)}");
		DeleteLotJobSheetSet();
	}

	public ICommand SaveLotJobSheetSetCommand
	{
		get { return new RelayCommand(_ => SaveLotJobSheetSet_Execute(), SaveLotJobSheetSet_CanExecute); }
	}
	private bool SaveLotJobSheetSet_CanExecute(object obj)
	{
		return true;
	}
	/// <summary>
	/// Saves doc. The QC PDF export setting command below makes the same call.
	/// </summary>
	private void SaveLotJobSheetSet_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(SaveLotJobSheetSet_Execute)}");
		doc.Save();
	}

	public ICommand SaveQcPdfExportSettingCommand
	{
		get { return new RelayCommand(_ => SaveQcPdfExportSettingExecute(), _ => SaveQcPdfExportSettingCanExecute()); }
	}
	private bool SaveQcPdfExportSettingCanExecute()
	{
		return true;
	}
	private void SaveQcPdfExportSettingExecute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(SaveQcPdfExportSettingExecute)}");
		doc.Save();
	}

	public ICommand CheckSelectedLotJobSheetSetsCommand
	{
		get { return new RelayCommand(_ => CheckSelectedLotJobSheetSets_Execute(), CheckSelectedLotJobSheetSets_CanExecute); }
	}
	/// <summary>
	/// Enabled when at least one row is selected.
	/// </summary>
	private bool CheckSelectedLotJobSheetSets_CanExecute(object obj)
	{
		if (dgLotJobSheetSets.SelectedItems.Count < 1)
			return false;

		return true;
	}
	/// <summary>
	/// Marks each selected row as checked and gives it a PDF export setting name. An
	/// EditLotJobSheetSet window is constructed but never shown; it is used only for its
	/// ExportPDFSettingsList.
	/// </summary>
	private void CheckSelectedLotJobSheetSets_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(CheckSelectedLotJobSheetSets_Execute)}");
		foreach (LotJobSheetSet item in dgLotJobSheetSets.SelectedItems)
		{
			item.IsChecked = true;
			EditLotJobSheetSet editWindow = new(doc)
			{
				lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc)
			};
			editWindow.OriginalOpt = item;
			// EditOpt is a fresh copy of the row's IsChecked, Rule, ViewSheetSet and PDF setting
			// name, so the resolution below works on the copy.
			LotJobSheetSet lotJobSheetSet = new LotJobSheetSet();
			lotJobSheetSet.IsChecked = editWindow.OriginalOpt.IsChecked;
			lotJobSheetSet.Rule = editWindow.OriginalOpt.Rule;
			lotJobSheetSet.ViewSheetSet = editWindow.OriginalOpt.ViewSheetSet;
			lotJobSheetSet.ExportPDFSettingsModel.Name = editWindow.OriginalOpt.ExportPDFSettingsModel.Name;
			editWindow.EditOpt = lotJobSheetSet;
			// If the row has no ExportPDFSettings, the first entry of ExportPDFSettingsList is
			// taken, which requires that list to be non-empty. Otherwise, the entry with the same
			// name is looked up.
			if (editWindow.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings == null)
			{
				editWindow.EditOpt.ExportPDFSettingsModel.Name = editWindow.ExportPDFSettingsList[0].Name;
			}
			else
			{
				IEnumerable<ExportPDFSettingsModel> list = editWindow.ExportPDFSettingsList.Where((ExportPDFSettingsModel ea) => ea.Name == editWindow.OriginalOpt.ExportPDFSettingsModel.Name);
				// When no entry matches by name, EditOpt keeps the name copied from the row.
				if (list.Count() > 0)
					editWindow.EditOpt.ExportPDFSettingsModel = list.ElementAtOrDefault(0);
			}

			// EditOpt took its IsChecked from the row, which was just set to true, so this branch
			// copies the resolved setting name back onto the row.
			if (editWindow.EditOpt.IsChecked)
			{
				item.IsChecked = true;
				item.ExportPDFSettingsModel.Name = editWindow.EditOpt.ExportPDFSettingsModel.Name;
			}
			else
			{
				editWindow.OriginalOpt.IsChecked = false;
				editWindow.OriginalOpt.ExportPDFSettingsModel = new ExportPDFSettingsModel();
				editWindow.OriginalOpt.Rule = "";
			}
		}
	}

	public ICommand UncheckSelectedLotJobSheetSetsCommand
	{
		get { return new RelayCommand(_ => UncheckSelectedLotJobSheetSets_Execute(), UncheckSelectedLotJobSheetSets_CanExecute); }
	}
	private bool UncheckSelectedLotJobSheetSets_CanExecute(object obj)
	{
		if (dgLotJobSheetSets.SelectedItems.Count < 1)
			return false;

		return true;
	}
	/// <summary>
	/// Unchecking also clears Rule and replaces the PDF settings with a new empty
	/// ExportPDFSettingsModel, matching the unchecked state produced by the check command's else
	/// branch.
	/// </summary>
	private void UncheckSelectedLotJobSheetSets_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(UncheckSelectedLotJobSheetSets_Execute)}");
		foreach (LotJobSheetSet lotJobSheetSet in dgLotJobSheetSets.SelectedItems.Cast<LotJobSheetSet>())
		{
			lotJobSheetSet.IsChecked = false;
			lotJobSheetSet.Rule = "";
			lotJobSheetSet.ExportPDFSettingsModel = new ExportPDFSettingsModel();
		}
	}
	#endregion LotJobSheetSet

	#region AutoDesk_Platform_Services

	public ICommand LoginLogoutCommand
	{
		get { return new RelayCommand(_ => LoginLogout_Execute(), LoginLogout_CanExecute); }
	}
	/// <summary>
	/// Refreshes the button label and user details every time the enabled state is queried, and
	/// always returns true.
	/// </summary>
	private bool LoginLogout_CanExecute(object obj)
	{
		SetAuthenticationButtonLabel();
		SetUserInformation();
		return true;
	}
	/// <summary>
	/// The static OAuthHandler.User decides the direction: null starts authorization; otherwise the
	/// token is disabled and the user is cleared. The user display is refreshed in both cases.
	/// </summary>
	private void LoginLogout_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(LoginLogout_Execute)}");
		OAuthHandler authSample = new(null,null);
		if (OAuthHandler.User == null)//not logged in, start login process
			authSample.Authorize();
		else //logged in, logout
		{
			TokenHandler token = new TokenHandler(null);
			token.DisableToken();
			OAuthHandler.User = null;
		}
		SetUserInformation();
	}

	public ICommand GetAutoSigninExecutableCommand
	{
		get { return new RelayCommand(_ => GetAutoSigninExecutable_Execute(), GetAutoSigninExecutable_CanExecute); }
	}
	private bool GetAutoSigninExecutable_CanExecute(object obj)
	{
		return true;
	}
	/// <summary>
	/// Cancelling the file dialog leaves both the saved setting and AutoLoginExecutable unchanged.
	/// </summary>
	private void GetAutoSigninExecutable_Execute()
	{
		System.Windows.Forms.OpenFileDialog dialog = new System.Windows.Forms.OpenFileDialog();
		dialog.Filter = "Executable Files (*.exe)|*.exe";
		dialog.Title = "Select the executable file to run on startup";
		if (dialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
			return;
		SettingTools.SaveAppSetting("ACCAutoLoginExecutableLocation", dialog.FileName);
		AutoLoginExecutable = dialog.FileName;
	}

	public ICommand OnAutoLoginSelectionChangedCommand
	{
		get { return new RelayCommand(_ => OnAutoLoginSelectionChanged_Execute(), OnAutoLoginSelectionChanged_CanExecute); }
	}
	private bool OnAutoLoginSelectionChanged_CanExecute(object obj)
	{
		return true;
	}
	/// <summary>
	/// Conversions.ToString stores the boolean as "True" or "False" under the AutoSignInACC key.
	/// The start-remote handler below does the same for AutoStartRemote.
	/// </summary>
	private void OnAutoLoginSelectionChanged_Execute()
	{
		SettingTools.SaveAppSetting("AutoSignInACC", Conversions.ToString(AutoLogin));
	}

	public ICommand OnStartRemoteAtStartupSelectionChangedCommand
	{
		get { return new RelayCommand(_ => OnStartRemoteAtStartupSelectionChanged_Execute(), OnStartRemoteAtStartupSelectionChanged_CanExecute); }
	}
	private bool OnStartRemoteAtStartupSelectionChanged_CanExecute(object obj)
	{
		return true;
	}
	private void OnStartRemoteAtStartupSelectionChanged_Execute()
	{
		SettingTools.SaveAppSetting("AutoStartRemote", Conversions.ToString(StartRemote));
	}

	public ICommand UploadCommand
	{
		get { return new RelayCommand(_ => Upload_Execute(), Upload_CanExecute); }
	}
	private bool Upload_CanExecute(object obj)
	{
		if (TokenHandler.CurrentToken == null)
			return false;

		return true;
	}
	/// <summary>
	/// Runs only if the upload dialog returns true. Matching Revit model files are queued on
	/// APSTools.CloudModelUploadList, then uploaded to the hub, project and folder ids read from
	/// lspecFile.
	/// </summary>
	private void Upload_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(Upload_Execute)}");
		ManuallyUploadCloudModelViewModel manuallyUploadCloudModelViewModel = new ManuallyUploadCloudModelViewModel(doc, lspecFile);
		ManuallyUploadCloudModel manuallyUploadCloudModel = new ManuallyUploadCloudModel(manuallyUploadCloudModelViewModel);
		bool? flag = manuallyUploadCloudModel.ShowDialog();
		if (flag.GetValueOrDefault())
		{
			// IgnoreWarnings is set before the upload and cleared after the try/catch, so it is
			// reset even when the upload throws.
			ExtApp.thisApp.IgnoreWarnings = true;

			DirectoryInfo projectInfo = GarbeRenDefaults.GetProjectDir(doc);

			List<FileInfo> files = APSTools.GetRevitModelFilesToUpload(projectInfo, manuallyUploadCloudModelViewModel.SolvedCategory, manuallyUploadCloudModelViewModel.OptSets.ToList());

			foreach (var file in files)
			{
				SolveRevitItem item = new SolveRevitItem(file);
				APSTools.CloudModelUploadList.Enqueue(item);
			}

			try
			{
				var hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecFile);
				var projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecFile);
				var folderId = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecFile);

				SolveTools.UploadAsCloudModelForSolvedModelOnly(hubId, projectId, folderId, uiApp, doc, true, true, null);

				// Non-Revit files are collected and uploaded only when
				// IncludeNonRevitFileInACCUpload is set, and only after the model upload call
				// returns.
				if (IncludeNonRevitFileInACCUpload)
				{
					List<FileInfo> NonRevitfiles = APSTools.GetNonRevitModelFilesToUpload(projectInfo, manuallyUploadCloudModelViewModel.SolvedCategory, manuallyUploadCloudModelViewModel.OptSets.ToList(), true);
					APSTools.UploadItemAlongSideSolvedModel(hubId, projectId, folderId, uiApp, NonRevitfiles, lspecFile, true);
				}

			}
			catch (Exception ex)
			{
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("uploading");
				Logger.LogError("Upload_Execute", ex);
			}
						
			ExtApp.thisApp.IgnoreWarnings = false;
		}
	}

	public ICommand CleanUpCloudModelCommand
	{
		get { return new RelayCommand(_ => CleanUpCloudModel_Execute(), CleanUpCloudModel_CanExecute); }
	}
	/// <summary>
	/// Requires a token and IsVersionLimit to be set.
	/// </summary>
	private bool CleanUpCloudModel_CanExecute(object obj)
	{
		if (TokenHandler.CurrentToken == null || !IsVersionLimit)
			return false;

		return true;
	}
	private void CleanUpCloudModel_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(CleanUpCloudModel_Execute)}");
		// MaxSolvedProjectsToKeep must be numeric and at least 1. A value of 0, for example, shows
		// the error and nothing is deleted.
		if (!Versioned.IsNumeric(MaxSolvedProjectsToKeep) || MaxSolvedProjectsToKeep < 1)
			MessageBox.Show("Please enter a valid numeric value greater than or equal to 1 for the 'Max. Solved Project Versions' field.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
		else
		{
			// Constructing the view model can record an error, which APSTools.IsError reports; the
			// browser is then not opened.
			HubsBrowserViewModel viewModel = new HubsBrowserViewModel(false);
			if (APSTools.IsError()) //error already displayed
				return;

			HubsBrowser dlg = new HubsBrowser(viewModel);
			var dlgResult = dlg.ShowDialog();

			if (dlgResult.GetValueOrDefault())
			{
				// Excess items are removed from the folder chosen in the browser, keeping
				// MaxSolvedProjectsToKeep versions. A false result shows the error stored in
				// APSTools.
				var success = APSTools.RemoveExcessAPSItems(lspecFile, viewModel.SelFolder, MaxSolvedProjectsToKeep);

				if (success == false)
					APSTools.ShowErrorMessage();
				else
					MessageBox.Show("The command has completed successfully.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
			}
		}
	}

	public ICommand BrowseFolderInCloudCommand
	{
		get { return new RelayCommand(_ => BrowseFolderInCloud_Execute(), BrowseFolderInCloud_CanExecute); }
	}
	private bool BrowseFolderInCloud_CanExecute(object obj)
	{
		if (TokenHandler.CurrentToken == null)
			return false;

		return true;
	}
	/// <summary>
	/// The chosen folder determines the selection: project and hub are looked up from the folder's
	/// HubId and ProjectId. ShowErrorMessage then reports any errors from those lookups.
	/// </summary>
	private void BrowseFolderInCloud_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(BrowseFolderInCloud_Execute)}");
		HubsBrowserViewModel viewModel = new HubsBrowserViewModel(false);
		if (APSTools.IsError()) //error already displayed
			return;

		HubsBrowser dlg = new HubsBrowser(viewModel);
		var dlgResult = dlg.ShowDialog();

		if (dlgResult.GetValueOrDefault())
		{
			SelFolder = viewModel.SelFolder;
			SelProject = APSTools.GetAPSProject(SelFolder.HubId, SelFolder.ProjectId);
			SelHub = APSTools.GetAPSHub(SelFolder.HubId);
			APSTools.ShowErrorMessage(); //show any other errors
		}
	}

	public ICommand RefreshCloudCommand
	{
		get { return new RelayCommand(_ => RefreshCloud_Execute(), RefreshCloud_CanExecute); }
	}
	private bool RefreshCloud_CanExecute(object obj)
	{
		if (TokenHandler.CurrentToken == null)
			return false;

		return true;
	}
	/// <summary>
	/// Re-fetches hub, then project, then folder. Each lookup uses the ids of the objects just
	/// refreshed, so this order must be kept. Any lookup returning null is replaced with an empty
	/// object, so SelHub, SelProject and SelFolder stay non-null for the next lookup.
	/// </summary>
	private void RefreshCloud_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(RefreshCloud_Execute)}");
		APSHub hub = APSTools.GetAPSHub(SelHub.Id);
		if (hub == null)
			hub = new APSHub();
		SelHub = hub;

		APSProject project = APSTools.GetAPSProject(SelHub.Id, SelProject.Id);
		if (project == null)
			project = new APSProject();
		SelProject = project;

		APSFolder folder = APSTools.GetAPSFolder(SelHub.Id, SelProject.Id, SelFolder.Id);
		if (folder == null)
			folder = new APSFolder();
		SelFolder = folder;
		APSTools.ShowErrorMessage(); //show any errors
	}

	public ICommand UploadXMLCommand
	{
		get { return new RelayCommand(_ => UploadXML_Execute(), UploadXML_CanExecute); }
	}
	private bool UploadXML_CanExecute(object obj)
	{
		if (TokenHandler.CurrentToken == null)
			return false;

		return true;
	}
	/// <summary>
	/// Upload stops silently if CheckSelectedAPSFolder rejects the selection. A false result from
	/// UploadXMLFiles shows the APSTools error, and an exception shows the unhandled-error dialog.
	/// The success message appears only when neither happened.
	/// </summary>
	private void UploadXML_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(UploadXML_Execute)}");
		try
		{
			if (!SettingTools.CheckSelectedAPSFolder(SelHub.Id, SelProject.Id, SelFolder.Id))
				return;

			bool retVal = SettingTools.UploadXMLFiles(lspecFile, IncludeGarberenXML, IncludeUserXML, IncludeHistoryXML, IncludeConnectDb, SelHub.Id, SelProject.Id, SelFolder.Id);
			if (!retVal)
			{
				APSTools.ShowErrorMessage();
				return;
			}
		}
		catch (Exception ex)
		{
			Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("uploading");
			Logger.LogError("UploadXML_Execute", ex);

			return;
		}

		MessageBox.Show("The command has completed successfully.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
	}

	public ICommand DownloadXMLCommand
	{
		get { return new RelayCommand(_ => DownloadXML_Execute(), DownloadXML_CanExecute); }
	}
	private bool DownloadXML_CanExecute(object obj)
	{
		if (TokenHandler.CurrentToken == null)
			return false;

		return true;
	}
	/// <summary>
	/// Follows the same flow as the upload, but DownloadXMLFiles takes only the project and folder
	/// ids, not the hub id.
	/// </summary>
	private void DownloadXML_Execute()
	{
		Logger.LogDebug($"{nameof(Settings)}.{nameof(DownloadXML_Execute)}");
		try
		{
			if (!SettingTools.CheckSelectedAPSFolder(SelHub.Id, SelProject.Id, SelFolder.Id))
				return;

			bool retVal = SettingTools.DownloadXMLFiles(lspecFile, IncludeGarberenXML, IncludeUserXML, IncludeHistoryXML, IncludeConnectDb, SelProject.Id, SelFolder.Id);
			if (!retVal)
			{
				APSTools.ShowErrorMessage();
				return;
			}
		}
		catch (Exception ex)
		{
			Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("downloading");
			Logger.LogError("DownloadXML_Execute", ex);
			return;
		}

		MessageBox.Show("The command has completed successfully.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
	}

	#endregion AutoDesk_Platform_Services

	#region SELECTING AN OPTION SET FAMILY
	/// <summary>
	/// Built with no CanExecute predicate, unlike the other commands here.
	/// </summary>
	public ICommand LoadSelectedOptionsListFamilyCommand
	{
		get { return new RelayCommand(_ => LoadSelectedOptionsListFamilyCommandExecute()); }
	}
	#endregion
}
