/*
 * Code-behind for a WPF settings window. It exposes bindable values (flags, lists, selections and
 * unit view models) and handlers that browse for folders and files, reload lists, and open edit
 * dialogs. Every property wrapper reads and writes the window's dependency-property store through
 * GetValue and SetValue, so bindings and code see the same value. Editing follows a fixed path: a
 * grid double-click calls an edit method, which opens a modal dialog on a copy of the item. On OK
 * it saves through SettingTools and then calls a Refresh method, which replaces the bound
 * collection. The handlers share the fields lspecFile, doc and vsslist.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Linq;
using System.Web;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services.ViewModels;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services.Services;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;
using Logger = GarbeRen.Logging.Logger;
using System.Windows.Input;
using GarbeRen.Revit.ViewModels;
namespace GarbeRen.Revit.Views
{
	public partial class Settings : Window
	{
		public bool PurgeAfterSolve
		{
			get
			{
				// Conversions.ToBoolean turns an unset or null stored value into false, so the
				// window starts with this option off until something assigns it.
				return Conversions.ToBoolean(base.GetValue(Settings.PurgeAfterSolveProperty));
			}
			set
			{
				base.SetValue(Settings.PurgeAfterSolveProperty, value);
			}
		}

		public bool PreserveWorksets
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.PreserveWorksetsProperty));
			}
			set
			{
				base.SetValue(Settings.PreserveWorksetsProperty, value);
			}
		}

		public ObservableCollection<LotJobSheetSet> LotJobSheetSets
		{
			get
			{
				// The stored collection is replaced as a whole by RefreshLotJobSheetSets rather
				// than edited in place. Callers holding an older reference, such as vsslist before
				// a refresh, keep seeing the old list.
				return (ObservableCollection<LotJobSheetSet>)base.GetValue(Settings.LotJobSheetSetsProperty);
			}
			set
			{
				base.SetValue(Settings.LotJobSheetSetsProperty, value);
			}
		}

		public ObservableCollection<LotJobSheetSet> FilteredLotJobSheetSets
		{
			get
			{
				return (ObservableCollection<LotJobSheetSet>)base.GetValue(Settings.FilteredLotJobSheetSetsProperty);
			}
			set
			{
				base.SetValue(Settings.FilteredLotJobSheetSetsProperty, value);
			}
		}

		public LotJobSheetSet SelLotJobSheetSet
		{
			get
			{
				return (LotJobSheetSet)base.GetValue(Settings.SelLotJobSheetSetProperty);
			}
			set
			{
				base.SetValue(Settings.SelLotJobSheetSetProperty, value);
			}
		}

		/// <summary>
		/// Holds the reference-plane subcategories offered for selection. SelRefPlaneSubCat holds
		/// the chosen entry from this collection.
		/// </summary>
		public ObservableCollection<CategoryModel> RefPlaneSubCats
		{
			get
			{
				return (ObservableCollection<CategoryModel>)base.GetValue(Settings.RefPlaneSubCatsProperty);
			}
			set
			{
				base.SetValue(Settings.RefPlaneSubCatsProperty, value);
			}
		}

		public CategoryModel SelRefPlaneSubCat
		{
			get
			{
				return (CategoryModel)base.GetValue(Settings.SelRefPlaneSubCatProperty);
			}
			set
			{
				base.SetValue(Settings.SelRefPlaneSubCatProperty, value);
			}
		}

		public bool IsSelectedOptionsListFamilyLoaded
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.IsSelectedOptionsListFamilyLoadedProperty));
			}
			set
			{
				base.SetValue(Settings.IsSelectedOptionsListFamilyLoadedProperty, value);
			}
		}

		public bool DefaultPrimarySolveViewExist
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.DefaultPrimarySolveViewExistProperty));
			}
			set
			{
				base.SetValue(Settings.DefaultPrimarySolveViewExistProperty, value);
			}
		}

		/// <summary>
		/// Filled by RefreshProjectFiles from the project file list stored in lspecFile.
		/// EditProjectFile calls that refresh again after a confirmed edit.
		/// </summary>
		public ObservableCollection<RevitProjectFile> ProjectFiles
		{
			get
			{
				return (ObservableCollection<RevitProjectFile>)base.GetValue(Settings.ProjectFilesProperty);
			}
			set
			{
				base.SetValue(Settings.ProjectFilesProperty, value);
			}
		}

		/// <summary>
		/// Filled by RefreshSolveRoutines, already sorted by SortOrder.
		/// </summary>
		public ObservableCollection<RevitSolveRoutine> SolveRoutines
		{
			get
			{
				return (ObservableCollection<RevitSolveRoutine>)base.GetValue(Settings.SolveRoutinesProperty);
			}
			set
			{
				base.SetValue(Settings.SolveRoutinesProperty, value);
			}
		}

		public ObservableCollection<ProjectDetailsCategory> ProjectDetails
		{
			get
			{
				return (ObservableCollection<ProjectDetailsCategory>)base.GetValue(Settings.ProjectDetailsProperty);
			}
			set
			{
				base.SetValue(Settings.ProjectDetailsProperty, value);
			}
		}

		/// <summary>
		/// Directory entries for lot exclusion, while the next three properties hold file entries.
		/// They are stored as DirectoryInfo and FileInfo objects rather than path strings.
		/// </summary>
		public ObservableCollection<DirectoryInfo> LotExcludeFolders
		{
			get
			{
				return (ObservableCollection<DirectoryInfo>)base.GetValue(Settings.LotExcludeFoldersProperty);
			}
			set
			{
				base.SetValue(Settings.LotExcludeFoldersProperty, value);
			}
		}

		public ObservableCollection<FileInfo> LotExcludeFilesAndFolders
		{
			get
			{
				return (ObservableCollection<FileInfo>)base.GetValue(Settings.LotExcludeFilesAndFoldersProperty);
			}
			set
			{
				base.SetValue(Settings.LotExcludeFilesAndFoldersProperty, value);
			}
		}

		public ObservableCollection<FileInfo> PostLotExcludeFilesAndFolders
		{
			get
			{
				return (ObservableCollection<FileInfo>)base.GetValue(Settings.PostLotExcludeFilesAndFoldersProperty);
			}
			set
			{
				base.SetValue(Settings.PostLotExcludeFilesAndFoldersProperty, value);
			}
		}

		public ObservableCollection<FileInfo> CombinedPostLotExcludeFilesAndFolders
		{
			get
			{
				return (ObservableCollection<FileInfo>)base.GetValue(Settings.CombinedPostLotExcludeFilesAndFoldersProperty);
			}
			set
			{
				base.SetValue(Settings.CombinedPostLotExcludeFilesAndFoldersProperty, value);
			}
		}

		/// <summary>
		/// The PostLot flags below are independent booleans; each null stored value reads as false
		/// through Conversions.ToBoolean.
		/// </summary>
		public bool PostLotExcludeAllChecked
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.PostLotExcludeAllCheckedProperty));
			}
			set
			{
				base.SetValue(Settings.PostLotExcludeAllCheckedProperty, value);
			}
		}

		public bool PostLotSelectAllChecked
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.PostLotSelectAllCheckedProperty));
			}
			set
			{
				base.SetValue(Settings.PostLotSelectAllCheckedProperty, value);
			}
		}

		public bool PostLotProjectFileChecked
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.PostLotProjectFileCheckedProperty));
			}
			set
			{
				base.SetValue(Settings.PostLotProjectFileCheckedProperty, value);
			}
		}

		public bool PostLotSheetsFileChecked
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.PostLotSheetsFileCheckedProperty));
			}
			set
			{
				base.SetValue(Settings.PostLotSheetsFileCheckedProperty, value);
			}
		}

		public bool PostLotXMLFileChecked
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.PostLotXMLFileCheckedProperty));
			}
			set
			{
				base.SetValue(Settings.PostLotXMLFileCheckedProperty, value);
			}
		}

		public bool PostLotExcludeNoneChecked
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.PostLotExcludeNoneCheckedProperty));
			}
			set
			{
				base.SetValue(Settings.PostLotExcludeNoneCheckedProperty, value);
			}
		}

		public ObservableCollection<ExportPDFSettingsModel> GlobalExportPDFSettingsList
		{
			get
			{
				return (ObservableCollection<ExportPDFSettingsModel>)base.GetValue(Settings.GlobalExportPDFSettingsListProperty);
			}
			set
			{
				base.SetValue(Settings.GlobalExportPDFSettingsListProperty, value);
			}
		}

		public ObservableCollection<LotJobSheetSet> GlobalViewSheetSetList
		{
			get
			{
				return (ObservableCollection<LotJobSheetSet>)base.GetValue(Settings.GlobalViewSheetSetProperty);
			}
			set
			{
				base.SetValue(Settings.GlobalViewSheetSetProperty, value);
			}
		}

		public ExportPDFSettingsModel GlobalExportPDFSettingsModel
		{
			get
			{
				return (ExportPDFSettingsModel)base.GetValue(Settings.GlobalExportPDFSettingsModelProperty);
			}
			set
			{
				base.SetValue(Settings.GlobalExportPDFSettingsModelProperty, value);
			}
		}

		public ObservableCollection<ViewSheetSetModel> QcViewSheetSetList
		{
			get
			{
				return (ObservableCollection<ViewSheetSetModel>)base.GetValue(Settings.QcViewSheetSetListProperty);
			}
			set
			{
				base.SetValue(Settings.QcViewSheetSetListProperty, value);
			}
		}

		public ViewSheetSetModel SelQcViewSheetSet
		{
			get
			{
				return (ViewSheetSetModel)base.GetValue(Settings.SelQcViewSheetSetProperty);
			}
			set
			{
				base.SetValue(Settings.SelQcViewSheetSetProperty, value);
			}
		}

		public ObservableCollection<ExportPDFSettingsModel> QcExportPDFSettingsList
		{
			get
			{
				return (ObservableCollection<ExportPDFSettingsModel>)base.GetValue(Settings.QcExportPDFSettingsListProperty);
			}
			set
			{
				base.SetValue(Settings.QcExportPDFSettingsListProperty, value);
			}
		}

		public ExportPDFSettingsModel SelQcExportPDFSettings
		{
			get
			{
				return (ExportPDFSettingsModel)base.GetValue(Settings.SelQcExportPDFSettingsProperty);
			}
			set
			{
				base.SetValue(Settings.SelQcExportPDFSettingsProperty, value);
			}
		}

		/// <summary>
		/// The dictionary maps each enum value to a display string. The SelGlobalPriority property
		/// below holds the chosen key.
		/// </summary>
		public Dictionary<GlobalPriority, string> GlobalPriority
		{
			get
			{
				return (Dictionary<GlobalPriority, string>)base.GetValue(Settings.GlobalPriorityProperty);
			}
			set
			{
				base.SetValue(Settings.GlobalPriorityProperty, value);
			}
		}

		public GlobalPriority SelGlobalPriority
		{
			get
			{
				// The stored value goes through Conversions.ToInteger before the enum cast, so a
				// boxed enum or an integer both work. A null stored value becomes 0, which is the
				// enum member with value 0.
				return (GlobalPriority)Conversions.ToInteger(base.GetValue(Settings.SelGlobalPriorityProperty));
			}
			set
			{
				base.SetValue(Settings.SelGlobalPriorityProperty, value);
			}
		}

		public bool StartRemote
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.StartRemoteProperty));
			}
			set
			{
				base.SetValue(Settings.StartRemoteProperty, value);
			}
		}

		public string AuthenticationButtonLabel
		{
			get
			{
				return Conversions.ToString(base.GetValue(Settings.AuthenticationButtonLabelProperty));
			}
			set
			{
				base.SetValue(Settings.AuthenticationButtonLabelProperty, value);
			}
		}

		public string APSUserInformation
		{
			get
			{
				return Conversions.ToString(base.GetValue(Settings.APSUserInformationProperty));
			}
			set
			{
				base.SetValue(Settings.APSUserInformationProperty, value);
			}
		}

		public bool IsVersionLimit
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.IsVersionLimitProperty));
			}
			set
			{
				base.SetValue(Settings.IsVersionLimitProperty, value);
			}
		}

		public int MaxSolvedProjectsToKeep
		{
			get
			{
				// A null stored value reads as 0 through Conversions.ToInteger.
				return Conversions.ToInteger(base.GetValue(Settings.MaxSolvedProjectsToKeepProperty));
			}
			set
			{
				base.SetValue(Settings.MaxSolvedProjectsToKeepProperty, value);
			}
		}

		/// <summary>
		/// SelHub, SelProject and SelFolder hold the chosen remote hub, project and folder; each
		/// starts as null until set.
		/// </summary>
		public APSHub SelHub
		{
			get
			{
				return (APSHub)base.GetValue(Settings.SelHubProperty);
			}
			set
			{
				base.SetValue(Settings.SelHubProperty, value);
			}
		}

		public APSProject SelProject
		{
			get
			{
				return (APSProject)base.GetValue(Settings.SelProjectProperty);
			}
			set
			{
				base.SetValue(Settings.SelProjectProperty, value);
			}
		}

		public APSFolder SelFolder
		{
			get
			{
				return (APSFolder)base.GetValue(Settings.SelFolderProperty);
			}
			set
			{
				base.SetValue(Settings.SelFolderProperty, value);
			}
		}

		public bool DisableBackupGarberenXML
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.DisableBackupGarberenXMLProperty));
			}
			set
			{
				base.SetValue(Settings.DisableBackupGarberenXMLProperty, value);
			}
		}

		public bool IncludeNonRevitFileInACCUpload
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.IncludeNonRevitFileInACCUploadProperty));
			}
			set
			{
				base.SetValue(Settings.IncludeNonRevitFileInACCUploadProperty, value);
			}
		}

		public string ServerAdministratorEmail
		{
			get
			{
				return Conversions.ToString(base.GetValue(Settings.ServerAdministratorEmailProperty));
			}
			set
			{
				base.SetValue(Settings.ServerAdministratorEmailProperty, value);
			}
		}

		public string UserName
		{
			get
			{
				return Conversions.ToString(base.GetValue(Settings.UserNameProperty));
			}
			set
			{
				base.SetValue(Settings.UserNameProperty, value);
			}
		}

		public bool AutoLogin
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.AutoLoginProperty));
			}
			set
			{
				base.SetValue(Settings.AutoLoginProperty, value);
			}
		}

		public string AutoLoginExecutable
		{
			get
			{
				return Conversions.ToString(base.GetValue(Settings.AutoLoginExecutableProperty));
			}
			set
			{
				base.SetValue(Settings.AutoLoginExecutableProperty, value);
			}
		}

		public bool IncludeGarberenXML
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.IncludeGarberenXMLProperty));
			}
			set
			{
				base.SetValue(Settings.IncludeGarberenXMLProperty, value);
			}
		}

		public bool IncludeUserXML
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.IncludeUserXMLProperty));
			}
			set
			{
				base.SetValue(Settings.IncludeUserXMLProperty, value);
			}
		}

		public bool IncludeHistoryXML
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.IncludeHistoryXMLProperty));
			}
			set
			{
				base.SetValue(Settings.IncludeHistoryXMLProperty, value);
			}
		}

		public bool IncludeConnectDb
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.IncludeConnectDbProperty));
			}
			set
			{
				base.SetValue(Settings.IncludeConnectDbProperty, value);
			}
		}

		public bool IsXrayInstalled
		{
			get
			{
				return Conversions.ToBoolean(base.GetValue(Settings.IsXrayInstalledProperty));
			}
			set
			{
				base.SetValue(Settings.IsXrayInstalledProperty, value);
			}
		}

		/// <summary>
		/// Each unit view model carries a distance value for label placement. The getter casts the
		/// stored object directly, so an unset value returns null.
		/// </summary>
		public UnitViewModel CenterLabelMaxObjectExtents
		{
			get
			{
				return (UnitViewModel)base.GetValue(Settings.CenterLabelMaxObjectExtentsProperty);
			}

			set
			{
				base.SetValue(Settings.CenterLabelMaxObjectExtentsProperty, value);
			}
		}

		public UnitViewModel GroupLabelsMaxObjectDistance
		{
			get
			{
				return (UnitViewModel)base.GetValue(Settings.GroupLabelsMaxObjectDistanceProperty);
			}

			set
			{
				base.SetValue(Settings.GroupLabelsMaxObjectDistanceProperty, value);
			}
		}

		/// <summary>
		/// Clearing the DataContext after the window closes detaches its bindings from the data
		/// object behind them, so they stop reading or updating it.
		/// </summary>
		private void Window_Closed(object sender, EventArgs e)
		{
			base.DataContext = null;
		}

		private void DispatchQueue_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug(nameof(Settings) + "." + nameof(DispatchQueue_Click), null);
			// The WinForms dialog is disposed by the using block. Only an OK result changes
			// DispatchQueue, so Cancel leaves the previous path as it was.
			using (System.Windows.Forms.FolderBrowserDialog folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog())
			{
				if (folderBrowserDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
				{
					DispatchQueue = folderBrowserDialog.SelectedPath;
				}
			}
		}

		private void DefaultJobLocation_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug(nameof(Settings) + "." + nameof(DefaultJobLocation_Click), null);
			// Works like DispatchQueue_Click: the chosen folder replaces DefaultJobLocation only
			// on OK.
			using (System.Windows.Forms.FolderBrowserDialog folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog())
			{
				if (folderBrowserDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
				{
					DefaultJobLocation = folderBrowserDialog.SelectedPath;
				}
			}
		}

		private void XrayDatabase_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug(nameof(Settings) + "." + nameof(XrayDatabase_Click), null);
			using (System.Windows.Forms.OpenFileDialog openFileDialog = new System.Windows.Forms.OpenFileDialog())
			{
				openFileDialog.Title = "Browse for Pipeline Connect Database";
				openFileDialog.Filter = "S3DB files (*.s3db)|*.s3db";
				// The starting folder comes from the current database path, or from lspecFile when
				// that path is null or empty. For example, an empty setting and an lspecFile of
				// C:\Jobs\A\spec.xml open the dialog in C:\Jobs\A.
				FileInfo fileInfo = new FileInfo(string.IsNullOrEmpty(ProjectSettings.XrayDatabase) ? lspecFile : ProjectSettings.XrayDatabase);
				openFileDialog.InitialDirectory = fileInfo.Directory.FullName;
				if (openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
				{
					// The chosen full file path is written straight into ProjectSettings, with no
					// further checks on the file.
					ProjectSettings.XrayDatabase = openFileDialog.FileName;
				}
			}
		}

		public void RefreshProjectFiles()
		{
			Logger.LogDebug(nameof(Settings) + "." + nameof(RefreshProjectFiles), null);
			// The list is read from the lspecFile path, and a new collection is assigned so the
			// binding receives a changed property value rather than item-level notifications.
			List<RevitProjectFile> revitProjectFiles = GarbeRenXml.GetRevitProjectFiles(lspecFile);
			ProjectFiles = new ObservableCollection<RevitProjectFile>(revitProjectFiles);
		}

		public void RefreshSolveRoutines()
		{
			Logger.LogDebug(nameof(Settings) + "." + nameof(RefreshSolveRoutines), null);
			List<RevitSolveRoutine> solveRoutines = SettingTools.GetSolveRoutines(lspecFile);
			// OrderBy is a stable sort, so routines with equal SortOrder keep the order in which
			// GetSolveRoutines returned them.
			SolveRoutines = new ObservableCollection<RevitSolveRoutine>(solveRoutines.OrderBy(sr => sr.SortOrder));
		}

		public void RefreshLotJobSheetSets(string action = "")
		{
			Logger.LogDebug(nameof(Settings) + "." + nameof(RefreshLotJobSheetSets), null);
			// This list is read from the Revit document, not from lspecFile, unlike project files
			// and solve routines.
			LotJobSheetSets = new ObservableCollection<LotJobSheetSet>(SettingTools.GetLotJobSheetSets(doc));
			// vsslist points to the same collection instance that was just bound, and
			// AddLotJobSheetSet hands it to its dialog.
			vsslist = LotJobSheetSets;
		}

		private void ProjectFiles_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
			Logger.LogDebug(nameof(Settings) + "." + nameof(ProjectFiles_MouseDoubleClick), null);
			try
			{
				// The sender is cast to DataGrid. A double-click with no row selected gives a null
				// SelectedItem, which fails the type test, so nothing opens.
				object selectedItem = ((DataGrid)sender).SelectedItem;
				if (selectedItem is RevitProjectFile)
				{
					EditProjectFile((RevitProjectFile)selectedItem);
				}
			}
			catch (Exception ex)
			{
				// The exception is recorded in the Visual Basic Err state and cleared again after
				// logging. The failure is only logged as a warning, with no dialog shown to the
				// user.
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.LogWarning(ex2);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// The dialog works on a copy built field by field from rpf, so the row shown in the grid
		/// stays unchanged if the user cancels.
		/// </summary>
		private void EditProjectFile(RevitProjectFile rpf)
		{
			Logger.LogDebug(nameof(Settings) + "." + nameof(EditProjectFile), null);
			try
			{
				EditProjectFile editProjectFile = new EditProjectFile();
				editProjectFile.lspecFile = lspecFile;
				editProjectFile.OriginalProjectFile = rpf;
				RevitProjectFile revitProjectFile = new RevitProjectFile(rpf.SolveOrder, rpf.FileName, rpf.SolvedFileName, rpf.Rule, rpf.DontMirror, rpf.GUID, rpf.ProjectId, rpf.FolderId, rpf.RevitProjectGuid, rpf.RevitModelGuid);
				editProjectFile.tmpProjectFile = revitProjectFile;
				// ShowDialog returns a nullable bool, and GetValueOrDefault treats null the same
				// as false, so only an explicit OK saves.
				bool? dialogResult = editProjectFile.ShowDialog();
				if (dialogResult.GetValueOrDefault())
				{
					// rpf.GUID identifies which stored entry to replace, even if the dialog
					// changed other fields of the copy. The list is then reloaded so the grid
					// shows the saved state.
					SettingTools.EditProjectFile(editProjectFile.lspecFile, editProjectFile.tmpProjectFile, rpf.GUID);
					RefreshProjectFiles();
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				// Failures here show an error dialog and are logged at error level, unlike the
				// double-click handler, which only logs a warning.
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing project file");
				Logger.LogError("EditProjectFile", ex2);
				ProjectData.ClearProjectError();
			}
		}

		private void LotJobSheetSet_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
			Logger.LogDebug(nameof(Settings) + "." + nameof(LotJobSheetSet_MouseDoubleClick), null);
			try
			{
				object selectedItem = ((DataGrid)sender).SelectedItem;
				// EditLotJobSheetSet reads the grid's selection itself rather than taking the item
				// as an argument. Any exception it throws ends up in this catch and is logged as a
				// warning.
				if (selectedItem is LotJobSheetSet)
				{
					EditLotJobSheetSet();
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.LogWarning(ex2);
				ProjectData.ClearProjectError();
			}
		}

		private void AddLotJobSheetSet()
		{
			Logger.LogDebug(nameof(Settings) + "." + nameof(AddLotJobSheetSet), null);
			// Reloading first makes vsslist match the document before it is handed to the dialog.
			RefreshLotJobSheetSets("");
			try
			{
				AddLotJobSheetSet addLotJobSheetSet = new AddLotJobSheetSet(doc, vsslist);
				addLotJobSheetSet.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
				addLotJobSheetSet.OriginalLotJobSheetSet = null;
				// The new set starts from the dialog's OriginalOpt defaults and is also the
				// dialog's tmpLotJobSheetSet, so the same object is seen from both sides.
				LotJobSheetSet lotJobSheetSet = new LotJobSheetSet();
				lotJobSheetSet.IsChecked = addLotJobSheetSet.OriginalOpt.IsChecked;
				lotJobSheetSet.Rule = addLotJobSheetSet.OriginalOpt.Rule;
				lotJobSheetSet.ViewSheetSet = addLotJobSheetSet.OriginalOpt.ViewSheetSet;
				lotJobSheetSet.ExportPDFSettingsModel = addLotJobSheetSet.OriginalOpt.ExportPDFSettingsModel;
				addLotJobSheetSet.tmpLotJobSheetSet = lotJobSheetSet;
				bool? dialogResult = addLotJobSheetSet.ShowDialog();
				if (dialogResult.GetValueOrDefault())
				{
					lotJobSheetSet.IsChecked = addLotJobSheetSet.EditOpt.IsChecked;
					lotJobSheetSet.Rule = addLotJobSheetSet.EditOpt.Rule;
					// ViewSheetSet is taken from EditOpt.ViewSheetSetModel rather than from a
					// ViewSheetSet field on EditOpt. Both the model and its inner set are stored
					// on the new entry.
					lotJobSheetSet.ViewSheetSet = addLotJobSheetSet.EditOpt.ViewSheetSetModel.ViewSheetSet;
					lotJobSheetSet.ViewSheetSetModel = addLotJobSheetSet.EditOpt.ViewSheetSetModel;
					lotJobSheetSet.ExportPDFSettingsModel = addLotJobSheetSet.EditOpt.ExportPDFSettingsModel;
					List<LotJobSheetSet> list = new List<LotJobSheetSet>();
					list.Add(lotJobSheetSet);
					// Only the one new set is passed to SaveLotJobSheetSets. The refresh that
					// follows reloads the full list from the document.
					SettingTools.SaveLotJobSheetSets(doc, list);
					RefreshLotJobSheetSets("");
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("adding lot job sheet set");
				Logger.LogError("AddLotJobSheetSet", ex2);
				ProjectData.ClearProjectError();
			}
		}

		private void EditLotJobSheetSet()
		{
			Logger.LogDebug(nameof(Settings) + "." + nameof(EditLotJobSheetSet), null);
			// There is no try/catch here. Exceptions reach LotJobSheetSet_MouseDoubleClick, its
			// only caller shown, which logs them as warnings.
			EditLotJobSheetSet editLotJobSheetSet = new EditLotJobSheetSet(doc);
			editLotJobSheetSet.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
			// OriginalOpt is the same object that is displayed in the grid, so later assignments
			// to it change the visible row directly.
			editLotJobSheetSet.OriginalOpt = (LotJobSheetSet)((Selector)dgLotJobSheetSets).SelectedItem;
			// The edit copy takes Rule, ViewSheetSet and PDF settings from the original, but not
			// IsChecked.
			LotJobSheetSet lotJobSheetSet = new LotJobSheetSet();
			lotJobSheetSet.Rule = editLotJobSheetSet.OriginalOpt.Rule;
			lotJobSheetSet.ViewSheetSet = editLotJobSheetSet.OriginalOpt.ViewSheetSet;
			lotJobSheetSet.ExportPDFSettingsModel = editLotJobSheetSet.OriginalOpt.ExportPDFSettingsModel;
			editLotJobSheetSet.EditOpt = lotJobSheetSet;
			if (editLotJobSheetSet.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings == null)
			{
				// When the original has no PDF settings, the first entry of the dialog's list is
				// used as the default. An empty list makes this index throw.
				editLotJobSheetSet.EditOpt.ExportPDFSettingsModel = editLotJobSheetSet.ExportPDFSettingsList[0];
			}
			else
			{
				// The match is by GUID, so EditOpt ends up holding the matching instance from the
				// dialog's own list. If nothing matches, EditOpt keeps the model copied from the
				// original.
				IEnumerable<ExportPDFSettingsModel> source = from pdfSettings in editLotJobSheetSet.ExportPDFSettingsList
					where pdfSettings.ExportPDFSettings.GUID == editLotJobSheetSet.EditOpt.ExportPDFSettingsModel.ExportPDFSettings.GUID
					select pdfSettings;
				if (source.Count() > 0)
				{
					editLotJobSheetSet.EditOpt.ExportPDFSettingsModel = source.ElementAtOrDefault(0);
				}
			}
			bool? dialogResult = editLotJobSheetSet.ShowDialog();
			if (dialogResult.GetValueOrDefault())
			{
				// The grid row is updated in place, and IsChecked is set to true on every
				// confirmed edit.
				editLotJobSheetSet.OriginalOpt.IsChecked = true;
				editLotJobSheetSet.OriginalOpt.ExportPDFSettingsModel = editLotJobSheetSet.EditOpt.ExportPDFSettingsModel;
				editLotJobSheetSet.OriginalOpt.Rule = editLotJobSheetSet.EditOpt.Rule;
				List<LotJobSheetSet> list = new List<LotJobSheetSet>();
				// The list holds lotJobSheetSet, the object given to the dialog as EditOpt. That
				// edited copy is what SaveLotJobSheetSets receives, and the refresh then rebuilds
				// the grid from the document.
				list.Add(lotJobSheetSet);
				SettingTools.SaveLotJobSheetSets(doc, list);
				RefreshLotJobSheetSets("");
			}
		}
	}
}
