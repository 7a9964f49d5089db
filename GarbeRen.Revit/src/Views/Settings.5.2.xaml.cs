/*
 * Command handlers for the Settings window, each exposed as an ICommand property that builds a new
 * RelayCommand on every read from an Execute method and, usually, a CanExecute predicate. They
 * edit the list of excluded files and folders, the lot job sheet sets in the dgLotJobSheetSets
 * grid, the ACC sign-in and auto-login app settings, and the cloud targets SelHub, SelProject and
 * SelFolder. Shared state flows through doc, lspecFile and uiApp, and the cloud commands are
 * enabled only while TokenHandler.CurrentToken is set. Upload and XML transfer read the selected
 * hub, project and folder ids, so those must be chosen through BrowseFolderInCloud or RefreshCloud
 * first.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Logging;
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
using System.Resources;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using Application = Autodesk.Revit.ApplicationServices.Application;
using Clipboard = System.Windows.Clipboard;
using Helpers = GarbeRen.Revit.Helpers;
using MessageBox = System.Windows.MessageBox;

namespace GarbeRen.Revit.Views;

public partial class Settings : Window, IComponentConnector, IStyleConnector
{
	/// <summary>
	/// Removes the selected entries from PostLotExcludeFilesAndFolders, except names that look like
	/// numbered Revit backups, which stay in the list and trigger a single warning at the end.
	/// </summary>
	private void RemovePostLotExcludeFilesAndFoldersCommand_Execute(object obj)
	{
		Logger.LogDebug("Settings.RemovePostLotExcludeFilesAndFoldersCommand_Execute");
		// Set when at least one selected item matched the backup pattern and was therefore left in
		// place.
		bool flag = false;
		if (lbPostLotExcludeFilesAndFolders.SelectedItems.Count > 1)
		{
			// The selection is enumerated while removals go to a separate copy, and the bound
			// collection is rebuilt from that copy afterwards.
			List<FileInfo> list = ((IEnumerable<FileInfo>)PostLotExcludeFilesAndFolders).ToList();
			int num = 0;
			// num follows the position in SelectedItems, so SelectedItems[num] below is the same
			// item as selectedItem.
			foreach (FileInfo selectedItem in (IEnumerable)lbPostLotExcludeFilesAndFolders.SelectedItems)
			{
				string text = "";
				// Builds the name prefix for the backup pattern. Example: "House.0001.rvt" has
				// extension ".rvt", Remove gives "House.0001", GetFileNameWithoutExtension gives
				// "House", so text is "House." and the pattern is "House.####.rvt". A name with no
				// extension keeps text empty and is tested against "####.rvt".
				if (Operators.CompareString(selectedItem.Extension, "", TextCompare: false) != 0)
				{
					text = Path.GetFileNameWithoutExtension(selectedItem.Name.Remove(selectedItem.Name.LastIndexOf("."))) + ".";
				}
				// In a Like pattern each # matches one digit, so "House.0001.rvt" matches and
				// "House.rvt" does not. CompareMethod.Binary is case-sensitive, so
				// "House.0001.RVT" is not treated as a backup.
				if (LikeOperator.LikeString(selectedItem.Name, text + "####.rvt", CompareMethod.Binary))
				{
					flag = true;
				}
				else
				{
					list.Remove((FileInfo)lbPostLotExcludeFilesAndFolders.SelectedItems[num]);
				}
				num++;
			}
			// The collection is cleared and refilled with fresh FileInfo objects built from each
			// FullName.
			PostLotExcludeFilesAndFolders.Clear();
			foreach (FileInfo item in list)
			{
				PostLotExcludeFilesAndFolders.Add(new FileInfo(item.FullName));
			}
		}
		else
		{
			// This branch reads SelectedItem directly and expects exactly one row to be selected;
			// the prefix and pattern test work as in the multi-select branch.
			string text2 = "";
			FileInfo fileInfo = (FileInfo)lbPostLotExcludeFilesAndFolders.SelectedItem;
			if (Operators.CompareString(fileInfo.Extension, "", TextCompare: false) != 0)
			{
				text2 = Path.GetFileNameWithoutExtension(fileInfo.Name.Remove(fileInfo.Name.LastIndexOf("."))) + ".";
			}
			if (LikeOperator.LikeString(fileInfo.Name, text2 + "####.rvt", CompareMethod.Binary))
			{
				flag = true;
			}
			else
			{
				PostLotExcludeFilesAndFolders.Remove((FileInfo)lbPostLotExcludeFilesAndFolders.SelectedItem);
			}
		}
		if (flag)
		{
			MessageBox.Show("Revit backup files should be handled using the Revit Backup File(s) toggle", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
		}
	}

	/// <summary>
	/// Adding is always enabled, whatever the grid selection.
	/// </summary>
	public ICommand AddLotJobSheetSetCommand => new RelayCommand((object a0) => AddLotJobSheetSet_Execute(), AddLotJobSheetSet_CanExecute);

	private bool AddLotJobSheetSet_CanExecute(object obj)
	{
		return true;
	}

	private void AddLotJobSheetSet_Execute()
	{
		Logger.LogDebug("Settings.AddLotJobSheetSet_Execute");
		AddLotJobSheetSet();
	}

	public ICommand EditLotJobSheetSetCommand => new RelayCommand((object a0) => EditLotJobSheetSet_Execute(), EditLotJobSheetSet_CanExecute);

	/// <summary>
	/// Editing needs exactly one selected row; no selection or a multi-row selection disables it.
	/// </summary>
	private bool EditLotJobSheetSet_CanExecute(object obj)
	{
		if (dgLotJobSheetSets.SelectedItem == null || dgLotJobSheetSets.SelectedItems.Count > 1)
		{
			return false;
		}
		return true;
	}

	private void EditLotJobSheetSet_Execute()
	{
		Logger.LogDebug("Settings.EditLotJobSheetSet_Execute");
		EditLotJobSheetSet();
	}

	public ICommand DeleteLotJobSheetSetCommand => new RelayCommand((object a0) => DeleteLotJobSheetSet_Execute(), DeleteLotJobSheetSet_CanExecute);

	/// <summary>
	/// Deleting uses the same single-row rule as editing.
	/// </summary>
	private bool DeleteLotJobSheetSet_CanExecute(object obj)
	{
		if (dgLotJobSheetSets.SelectedItem == null || dgLotJobSheetSets.SelectedItems.Count > 1)
		{
			return false;
		}
		return true;
	}

	private void DeleteLotJobSheetSet_Execute()
	{
		Logger.LogDebug("Settings.DeleteLotJobSheetSet_Execute");
		DeleteLotJobSheetSet();
	}

	public ICommand SaveLotJobSheetSetCommand => new RelayCommand((object a0) => SaveLotJobSheetSet_Execute(), SaveLotJobSheetSet_CanExecute);

	private bool SaveLotJobSheetSet_CanExecute(object obj)
	{
		return true;
	}

	private void SaveLotJobSheetSet_Execute()
	{
		Logger.LogDebug("Settings.SaveLotJobSheetSet_Execute");
		// Saving writes nothing of its own here; it saves the Revit document.
		doc.Save();
	}

	public ICommand SaveQcPdfExportSettingCommand => new RelayCommand((object a0) => SaveQcPdfExportSettingExecute(), (object a0) => SaveQcPdfExportSettingCanExecute());

	private bool SaveQcPdfExportSettingCanExecute()
	{
		return true;
	}

	private void SaveQcPdfExportSettingExecute()
	{
		Logger.LogDebug("Settings.SaveQcPdfExportSettingExecute");
		// Same as SaveLotJobSheetSet: the only persistence step is doc.Save().
		doc.Save();
	}

	public ICommand CheckSelectedLotJobSheetSetsCommand => new RelayCommand((object a0) => CheckSelectedLotJobSheetSets_Execute(), CheckSelectedLotJobSheetSets_CanExecute);

	/// <summary>
	/// Enabled whenever at least one row is selected.
	/// </summary>
	private bool CheckSelectedLotJobSheetSets_CanExecute(object obj)
	{
		if (dgLotJobSheetSets.SelectedItems.Count < 1)
		{
			return false;
		}
		return true;
	}

	/// <summary>
	/// For each selected set, marks it checked and resolves its PDF export setting. An
	/// EditLotJobSheetSet window is built only to reach its ExportPDFSettingsList; it is never
	/// shown.
	/// </summary>
	private void CheckSelectedLotJobSheetSets_Execute()
	{
		Logger.LogDebug("Settings.CheckSelectedLotJobSheetSets_Execute");
		foreach (LotJobSheetSet selectedItem in (IEnumerable)dgLotJobSheetSets.SelectedItems)
		{
			selectedItem.IsChecked = true;
			EditLotJobSheetSet editWindow = new EditLotJobSheetSet(doc);
			editWindow.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
			// Each pass reads the loop variable for the set being checked.
			editWindow.OriginalOpt = selectedItem;
			// EditOpt is a copy of the set, so the matching below works on the copy before
			// anything is written back.
			LotJobSheetSet lotJobSheetSet = new LotJobSheetSet();
			lotJobSheetSet.IsChecked = editWindow.OriginalOpt.IsChecked;
			lotJobSheetSet.Rule = editWindow.OriginalOpt.Rule;
			lotJobSheetSet.ViewSheetSet = editWindow.OriginalOpt.ViewSheetSet;
			lotJobSheetSet.ExportPDFSettingsModel.Name = editWindow.OriginalOpt.ExportPDFSettingsModel.Name;
			editWindow.EditOpt = lotJobSheetSet;
			if (editWindow.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings == null)
			{
				// With no export settings attached, the first entry of ExportPDFSettingsList is
				// used by name, so that list must hold at least one entry.
				editWindow.EditOpt.ExportPDFSettingsModel.Name = editWindow.ExportPDFSettingsList[0].Name;
			}
			else
			{
				// A candidate matches only if Id, ExportPDFSettingRuleId, ExportFrom and Type all
				// equal those of the set's current settings.
				IEnumerable<ExportPDFSettingsModel> source = editWindow.ExportPDFSettingsList.Where((ExportPDFSettingsModel f) => f.ExportPDFSettings.Id == editWindow.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings.Id && f.ExportPDFSettings.ExportPDFSettingRuleId == editWindow.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings.ExportPDFSettingRuleId && f.ExportPDFSettings.ExportFrom == editWindow.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings.ExportFrom && f.ExportPDFSettings.Type == editWindow.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings.Type);
				if (source.Count() > 0)
				{
					// The first match replaces the model; with no match the name copied earlier is
					// kept.
					editWindow.EditOpt.ExportPDFSettingsModel = source.ElementAtOrDefault(0);
				}
			}
			if (editWindow.EditOpt.IsChecked)
			{
				selectedItem.IsChecked = true;
				// Only the resolved Name is written back to the grid item; the item's own
				// ExportPDFSettingsModel object is kept.
				selectedItem.ExportPDFSettingsModel.Name = editWindow.EditOpt.ExportPDFSettingsModel.Name;
			}
			else
			{
				editWindow.OriginalOpt.IsChecked = false;
				editWindow.OriginalOpt.ExportPDFSettingsModel = new ExportPDFSettingsModel();
				editWindow.OriginalOpt.Rule = "";
			}
		}
	}

	public ICommand UncheckSelectedLotJobSheetSetsCommand => new RelayCommand((object a0) => UncheckSelectedLotJobSheetSets_Execute(), UncheckSelectedLotJobSheetSets_CanExecute);

	private bool UncheckSelectedLotJobSheetSets_CanExecute(object obj)
	{
		if (dgLotJobSheetSets.SelectedItems.Count < 1)
		{
			return false;
		}
		return true;
	}

	/// <summary>
	/// Clears each selected set: unchecked, Rule emptied and a new empty ExportPDFSettingsModel
	/// assigned.
	/// </summary>
	private void UncheckSelectedLotJobSheetSets_Execute()
	{
		Logger.LogDebug("Settings.UncheckSelectedLotJobSheetSets_Execute");
		foreach (LotJobSheetSet selectedItem in (IEnumerable)dgLotJobSheetSets.SelectedItems)
		{
			selectedItem.IsChecked = false;
			selectedItem.Rule = "";
			selectedItem.ExportPDFSettingsModel = new ExportPDFSettingsModel();
		}
	}

	public ICommand LoginLogoutCommand => new RelayCommand((object a0) => LoginLogout_Execute(), LoginLogout_CanExecute);

	/// <summary>
	/// Besides always returning true, this refreshes the button label and user details each time
	/// WPF re-queries the command's state.
	/// </summary>
	private bool LoginLogout_CanExecute(object obj)
	{
		SetAuthenticationButtonLabel();
		SetUserInformation();
		return true;
	}

	private void LoginLogout_Execute()
	{
		Logger.LogDebug("Settings.LoginLogout_Execute");
		// OAuthHandler.User decides the action: when it is null the user is signed in, otherwise
		// the token is disabled and the user cleared. The user details are then refreshed either
		// way.
		OAuthHandler oAuthHandler = new OAuthHandler(null, null);
		if (OAuthHandler.User == null)
		{
			oAuthHandler.Authorize();
		}
		else
		{
			new TokenHandler(null).DisableToken();
			OAuthHandler.User = null;
		}
		SetUserInformation();
	}

	public ICommand GetAutoSigninExecutableCommand => new RelayCommand((object a0) => GetAutoSigninExecutable_Execute(), GetAutoSigninExecutable_CanExecute);

	private bool GetAutoSigninExecutable_CanExecute(object obj)
	{
		return true;
	}

	/// <summary>
	/// Lets the user choose an .exe; cancelling the dialog leaves both the saved setting and
	/// AutoLoginExecutable as they were.
	/// </summary>
	private void GetAutoSigninExecutable_Execute()
	{
		System.Windows.Forms.OpenFileDialog openFileDialog = new System.Windows.Forms.OpenFileDialog();
		openFileDialog.Filter = "Executable Files (*.exe)|*.exe";
		openFileDialog.Title = "Select the executable file to run on startup";
		if (openFileDialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
		{
			return;
		}
		// The path is saved to app settings before the bound property is updated.
		SettingTools.SaveAppSetting("ACCAutoLoginExecutableLocation", openFileDialog.FileName);
		AutoLoginExecutable = openFileDialog.FileName;
	}

	public ICommand OnAutoLoginSelectionChangedCommand => new RelayCommand((object a0) => OnAutoLoginSelectionChanged_Execute(), OnAutoLoginSelectionChanged_CanExecute);

	private bool OnAutoLoginSelectionChanged_CanExecute(object obj)
	{
		return true;
	}

	private void OnAutoLoginSelectionChanged_Execute()
	{
		// Conversions.ToString on the Boolean stores "True" or "False" under AutoSignInACC.
		SettingTools.SaveAppSetting("AutoSignInACC", Conversions.ToString(AutoLogin));
	}

	public ICommand OnStartRemoteAtStartupSelectionChangedCommand => new RelayCommand((object a0) => OnStartRemoteAtStartupSelectionChanged_Execute(), OnStartRemoteAtStartupSelectionChanged_CanExecute);

	private bool OnStartRemoteAtStartupSelectionChanged_CanExecute(object obj)
	{
		return true;
	}

	private void OnStartRemoteAtStartupSelectionChanged_Execute()
	{
		// Stores StartRemote as "True" or "False" under AutoStartRemote.
		SettingTools.SaveAppSetting("AutoStartRemote", Conversions.ToString(StartRemote));
	}

	public ICommand UploadCommand => new RelayCommand((object a0) => Upload_Execute(), Upload_CanExecute);

	private bool Upload_CanExecute(object obj)
	{
		// Upload is possible only while a token is held.
		if (TokenHandler.CurrentToken == null)
		{
			return false;
		}
		return true;
	}

	/// <summary>
	/// After the dialog is confirmed, collects the Revit models for the chosen category and option
	/// sets from the project folder, queues each one, uploads them to the hub, project and folder
	/// saved in lspecFile, and optionally uploads non-Revit files beside them. IgnoreWarnings is
	/// set for the whole run.
	/// </summary>
	private void Upload_Execute()
	{
		Logger.LogDebug("Settings.Upload_Execute");
		ManuallyUploadCloudModelViewModel manuallyUploadCloudModelViewModel = new ManuallyUploadCloudModelViewModel(doc, lspecFile);
		ManuallyUploadCloudModel manuallyUploadCloudModel = new ManuallyUploadCloudModel(manuallyUploadCloudModelViewModel);
		if (manuallyUploadCloudModel.ShowDialog() == true)
		{
			ExtApp.thisApp.IgnoreWarnings = true;
			DirectoryInfo unsolvedDirInfo = GarbeRenDefaults.GetProjectDir(doc);
			List<FileInfo> revitModelFilesToUpload = APSTools.GetRevitModelFilesToUpload(unsolvedDirInfo, manuallyUploadCloudModelViewModel.SolvedCategory, ((IEnumerable<OptSet>)manuallyUploadCloudModelViewModel.OptSets).ToList());
			foreach (FileInfo item in revitModelFilesToUpload)
			{
				SolveRevitItem solveRevitItem = new SolveRevitItem(item);
				APSTools.CloudModelUploadList.Enqueue(solveRevitItem);
			}
			try
			{
				string autodeskDocsSelHubSettings = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecFile);
				string autodeskDocsSelProjectSettings = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecFile);
				string autodeskDocsSelFolderSettings = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecFile);
				// Uploads what was queued in CloudModelUploadList, so the enqueue loop must come
				// first.
				SolveTools.UploadAsCloudModelForSolvedModelOnly(autodeskDocsSelHubSettings, autodeskDocsSelProjectSettings, autodeskDocsSelFolderSettings, uiApp, doc, true, true, null);
				if (IncludeNonRevitFileInACCUpload)
				{
					List<FileInfo> nonRevitModelFilesToUpload = APSTools.GetNonRevitModelFilesToUpload(unsolvedDirInfo, manuallyUploadCloudModelViewModel.SolvedCategory, ((IEnumerable<OptSet>)manuallyUploadCloudModelViewModel.OptSets).ToList(), true);
					APSTools.UploadItemAlongSideSolvedModel(autodeskDocsSelHubSettings, autodeskDocsSelProjectSettings, autodeskDocsSelFolderSettings, uiApp, nonRevitModelFilesToUpload, lspecFile, overwriteIfExistsOption: true);
				}
			}
			catch (Exception obj)
			{
				// Failures in the upload block are logged and shown as an error dialog instead of
				// escaping, so IgnoreWarnings is still reset below.
				ProjectData.SetProjectError(obj);
				Exception ex = obj;
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("uploading");
				Logger.LogError("Upload_Execute", ex);
				ProjectData.ClearProjectError();
			}
			ExtApp.thisApp.IgnoreWarnings = false;
		}
	}

	public ICommand CleanUpCloudModelCommand => new RelayCommand((object a0) => CleanUpCloudModel_Execute(), CleanUpCloudModel_CanExecute);

	private bool CleanUpCloudModel_CanExecute(object obj)
	{
		// Needs both a token and IsVersionLimit to be enabled.
		if (TokenHandler.CurrentToken == null || !IsVersionLimit)
		{
			return false;
		}
		return true;
	}

	private void CleanUpCloudModel_Execute()
	{
		Logger.LogDebug("Settings.CleanUpCloudModel_Execute");
		// The limit must be at least 1. A value of 0 shows the error and stops before any cloud
		// call is made.
		if (!Versioned.IsNumeric((object)MaxSolvedProjectsToKeep) || MaxSolvedProjectsToKeep < 1)
		{
			MessageBox.Show("Please enter a valid numeric value greater than or equal to 1 for the 'Max. Solved Project Versions' field.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
			return;
		}
		HubsBrowserViewModel hubsBrowserViewModel = new HubsBrowserViewModel(isSettingPage: false);
		// Stops quietly if building the hub browser's view model left an APS error.
		if (APSTools.IsError())
		{
			return;
		}
		HubsBrowser hubsBrowser = new HubsBrowser(hubsBrowserViewModel);
		if (hubsBrowser.ShowDialog() == true)
		{
			// Removes the surplus solved project versions in the chosen folder, keeping at most
			// MaxSolvedProjectsToKeep, and shows success or the APS error afterwards.
			if (!APSTools.RemoveExcessAPSItems(lspecFile, hubsBrowserViewModel.SelFolder, MaxSolvedProjectsToKeep))
			{
				APSTools.ShowErrorMessage();
			}
			else
			{
				MessageBox.Show("The command has completed successfully.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Asterisk);
			}
		}
	}

	public ICommand BrowseFolderInCloudCommand => new RelayCommand((object a0) => BrowseFolderInCloud_Execute(), BrowseFolderInCloud_CanExecute);

	private bool BrowseFolderInCloud_CanExecute(object obj)
	{
		if (TokenHandler.CurrentToken == null)
		{
			return false;
		}
		return true;
	}

	private void BrowseFolderInCloud_Execute()
	{
		Logger.LogDebug("Settings.BrowseFolderInCloud_Execute");
		HubsBrowserViewModel hubsBrowserViewModel = new HubsBrowserViewModel(isSettingPage: false);
		if (APSTools.IsError())
		{
			return;
		}
		HubsBrowser hubsBrowser = new HubsBrowser(hubsBrowserViewModel);
		if (hubsBrowser.ShowDialog() == true)
		{
			// The project and hub are looked up again from the ids held by the chosen folder, so
			// all three selections stay consistent.
			SelFolder = hubsBrowserViewModel.SelFolder;
			SelProject = APSTools.GetAPSProject(SelFolder.HubId, SelFolder.ProjectId);
			SelHub = APSTools.GetAPSHub(SelFolder.HubId);
			APSTools.ShowErrorMessage();
		}
	}

	public ICommand RefreshCloudCommand => new RelayCommand((object a0) => RefreshCloud_Execute(), RefreshCloud_CanExecute);

	private bool RefreshCloud_CanExecute(object obj)
	{
		if (TokenHandler.CurrentToken == null)
		{
			return false;
		}
		return true;
	}

	private void RefreshCloud_Execute()
	{
		Logger.LogDebug("Settings.RefreshCloud_Execute");
		// Each lookup falls back to an empty object when it returns null. The order matters: the
		// refreshed hub id feeds the project lookup, and both feed the folder lookup.
		APSHub aPSHub = APSTools.GetAPSHub(SelHub.Id) ?? new APSHub();
		SelHub = aPSHub;
		APSProject aPSProject = APSTools.GetAPSProject(SelHub.Id, SelProject.Id) ?? new APSProject();
		SelProject = aPSProject;
		APSFolder aPSFolder = APSTools.GetAPSFolder(SelHub.Id, SelProject.Id, SelFolder.Id) ?? new APSFolder();
		SelFolder = aPSFolder;
		APSTools.ShowErrorMessage();
	}

	public ICommand UploadXMLCommand => new RelayCommand((object a0) => UploadXML_Execute(), UploadXML_CanExecute);

	private bool UploadXML_CanExecute(object obj)
	{
		if (TokenHandler.CurrentToken == null)
		{
			return false;
		}
		return true;
	}

	private void UploadXML_Execute()
	{
		Logger.LogDebug("Settings.UploadXML_Execute");
		try
		{
			// A failed folder check ends the command with no success message.
			if (!SettingTools.CheckSelectedAPSFolder(SelHub.Id, SelProject.Id, SelFolder.Id))
			{
				return;
			}
			// The Include flags choose which files are uploaded; a false result shows the APS
			// error and ends the command.
			if (!SettingTools.UploadXMLFiles(lspecFile, IncludeGarberenXML, IncludeUserXML, IncludeHistoryXML, IncludeConnectDb, SelHub.Id, SelProject.Id, SelFolder.Id))
			{
				APSTools.ShowErrorMessage();
				return;
			}
		}
		catch (Exception obj)
		{
			ProjectData.SetProjectError(obj);
			Exception ex = obj;
			Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("uploading");
			Logger.LogError("UploadXML_Execute", ex);
			ProjectData.ClearProjectError();
			return;
		}
		// Reached only when the folder check and the upload both succeed without an exception.
		MessageBox.Show("The command has completed successfully.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Asterisk);
	}

	public ICommand DownloadXMLCommand => new RelayCommand((object a0) => DownloadXML_Execute(), DownloadXML_CanExecute);

	private bool DownloadXML_CanExecute(object obj)
	{
		if (TokenHandler.CurrentToken == null)
		{
			return false;
		}
		return true;
	}

	private void DownloadXML_Execute()
	{
		Logger.LogDebug("Settings.DownloadXML_Execute");
		try
		{
			if (!SettingTools.CheckSelectedAPSFolder(SelHub.Id, SelProject.Id, SelFolder.Id))
			{
				return;
			}
			// Unlike the upload, the download is given only the project and folder ids, not the
			// hub id.
			if (!SettingTools.DownloadXMLFiles(lspecFile, IncludeGarberenXML, IncludeUserXML, IncludeHistoryXML, IncludeConnectDb, SelProject.Id, SelFolder.Id))
			{
				APSTools.ShowErrorMessage();
				return;
			}
		}
		catch (Exception obj)
		{
			ProjectData.SetProjectError(obj);
			Exception ex = obj;
			Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("downloading");
			Logger.LogError("DownloadXML_Execute", ex);
			ProjectData.ClearProjectError();
			return;
		}
		MessageBox.Show("The command has completed successfully.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Asterisk);
	}

	/// <summary>
	/// Built with no CanExecute predicate.
	/// </summary>
	public ICommand LoadSelectedOptionsListFamilyCommand => new RelayCommand((object a0) => LoadSelectedOptionsListFamilyCommandExecute());
}
