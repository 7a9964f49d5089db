/*
 * Runs the settings window's commands for the project-file grid and for two exclusion lists:
 * LotExcludeFilesAndFolders and PostLotExcludeFilesAndFolders. Each command property pairs an
 * Execute method with a CanExecute check that reads the current grid or list selection and
 * checkbox states. Adding to the lot list checks each chosen path against the folder of lspecFile,
 * against both lists, against built-in folder names, against a numbered backup-name pattern and
 * against the project files read from lspecFile. Errors from deleting or opening project files are
 * logged and shown in a dialog, not rethrown.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using GarbeRen.Common;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Markup;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.Logging;
using GarbeRen.Revit.Helpers;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows.Forms;
using MessageBox = System.Windows.MessageBox;
namespace GarbeRen.Revit.Views
{
	[DesignerGenerated]
	public partial class Settings : Window, IComponentConnector, IStyleConnector
	{
		/// <summary>
		/// Each command getter builds a new RelayCommand on every read, so a binding gets a fresh
		/// instance each time it reads the property.
		/// </summary>
		public ICommand DeleteProjectFileCommand
		{
			get
			{
				return new RelayCommand(delegate
				{
					DeleteProjectFile_Execute();
				}, DeleteProjectFile_CanExecute);
			}
		}

		public ICommand OpenCloudModelProjectFileCommand
		{
			get
			{
				return new RelayCommand(delegate
				{
					OpenCloudModelProjectFileCommand_Execute();
				}, (object obj) => OpenCloudModelProjectFileCommand_CanExecute());
			}
		}

		public ICommand AddLotExcludeFolderCommand
		{
			get
			{
				return new RelayCommand(AddLotExcludeFolderCommand_Execute, AddLotExcludeFolderCommand_CanExecute);
			}
		}

		public ICommand AddLotExcludeFileCommand
		{
			get
			{
				return new RelayCommand(AddLotExcludeFileCommand_Execute, AddLotExcludeFileCommand_CanExecute);
			}
		}

		public ICommand RemoveLotExcludeFilesAndFoldersCommand
		{
			get
			{
				return new RelayCommand(RemoveLotExcludeFilesAndFoldersCommand_Execute, RemoveLotExcludeFilesAndFoldersCommand_CanExecute);
			}
		}

		public ICommand ClearLotExcludeFilesAndFoldersCommand
		{
			get
			{
				return new RelayCommand(ClearLotExcludeFilesAndFoldersCommand_Execute, ClearLotExcludeFilesAndFoldersCommand_CanExecute);
			}
		}

		public ICommand ClearPostLotExcludeFilesAndFoldersCommand
		{
			get
			{
				return new RelayCommand(ClearPostLotExcludeFilesAndFoldersCommand_Execute, ClearPostLotExcludeFilesAndFoldersCommand_CanExecute);
			}
		}

		private void EditProjectFile_Execute()
		{
			Logger.LogDebug($"{"Settings"}.{"EditProjectFile_Execute"}");
			// A null selection casts to null and is passed to EditProjectFile unchanged.
			EditProjectFile((RevitProjectFile)dgProjectFiles.SelectedItem);
		}

		private bool DeleteProjectFile_CanExecute(object obj)
		{
			// Any selection enables deletion, including several rows, because the execute path
			// loops over SelectedItems.
			if (dgProjectFiles.SelectedItems.Count > 0)
			{
				return true;
			}
			return false;
		}

		private void DeleteProjectFile_Execute()
		{
			Logger.LogDebug($"{"Settings"}.{"DeleteProjectFile_Execute"}");
			try
			{
				// Nothing is deleted unless the user answers Yes.
				if (MessageBox.Show("Delete selected Project File(s)?", "Delete?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
				{
					checked
					{
						IEnumerator enumerator = default(IEnumerator);
						try
						{
							enumerator = dgProjectFiles.SelectedItems.GetEnumerator();
							while (enumerator.MoveNext())
							{
								object current = enumerator.Current;
								// Each selected row is removed from lspecFile in turn. A row that
								// is not a RevitProjectFile makes the cast throw, which the catch
								// below handles.
								SettingTools.DeleteProjectFile(lspecFile, (RevitProjectFile)current);
							}
						}
						finally
						{
							if (enumerator is IDisposable)
							{
								(enumerator as IDisposable).Dispose();
							}
						}
						// The grid is refreshed once, after all deletions. If any deletion throws,
						// the refresh is skipped and the remaining rows are not processed.
						RefreshProjectFiles();
					}
				}
			}
			catch (Exception ex)
			{
				// The error is shown and logged but not rethrown, so the command returns normally.
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("deleting project file");
				Logger.LogError("DeleteProjectFile_Execute", ex2);
				ProjectData.ClearProjectError();
			}
		}

		private bool OpenCloudModelProjectFileCommand_CanExecute()
		{
			// A null selection fails this type test, so the command is disabled when nothing is
			// selected.
			if (dgProjectFiles.SelectedItem is RevitProjectFile)
			{
				RevitProjectFile revitProjectFile = (RevitProjectFile)dgProjectFiles.SelectedItem;
				if (revitProjectFile.IsCloudModel)
				{
					return true;
				}
			}
			return false;
		}

		private void OpenCloudModelProjectFileCommand_Execute()
		{
			Logger.LogDebug($"{"Settings"}.{"OpenCloudModelProjectFileCommand_Execute"}");
			try
			{
				RevitProjectFile revitProjectFile = (RevitProjectFile)dgProjectFiles.SelectedItem;
				// The cloud path uses the US region and the two GUID strings stored on the project
				// file. A missing or malformed string makes the Guid constructor throw, and the
				// catch below reports it.
				ModelPath modelPath = ModelPathUtils.ConvertCloudGUIDsToCloudPath(ModelPathUtils.CloudRegionUS, new Guid(revitProjectFile.RevitProjectGuid), new Guid(revitProjectFile.RevitModelGuid));
				OpenOptions openOptions = new OpenOptions();
				OpenFromCloudCallback openFromCloudCallback = new OpenFromCloudCallback();
				UIDocument uIDocument = uiApp.OpenAndActivateDocument(modelPath, openOptions, false, openFromCloudCallback);
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("opening the model");
				Logger.LogError("OpenCloudModelProjectFileCommand_Execute", ex2);
				ProjectData.ClearProjectError();
			}
		}

		private bool AddLotExcludeFolderCommand_CanExecute(object obj)
		{
			// Always enabled; the checks happen after the folder is chosen.
			return true;
		}

		private void AddLotExcludeFolderCommand_Execute(object obj)
		{
			Logger.LogDebug($"{"Settings"}.{"AddLotExcludeFolderCommand_Execute"}");
			// The folder containing lspecFile is the anchor: the dialog starts there, and chosen
			// folders must lie below it.
			FileInfo fileInfo = new FileInfo(lspecFile);
			FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog();
			bool flag = false;
			folderBrowserDialog.ShowNewFolderButton = false;
			folderBrowserDialog.SelectedPath = fileInfo.DirectoryName;
			if (folderBrowserDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
			{
				// FileInfo is used only for FullName and DirectoryName; for a folder,
				// DirectoryName is the parent of the chosen folder.
				FileInfo fileInfo2 = new FileInfo(folderBrowserDialog.SelectedPath);
				// text holds the full name of a matching list entry. While it differs from the
				// chosen path, no match has been found.
				string text = "";
				// The chosen path must lie inside the garberen.xml folder, case-insensitively,
				// and must not be that folder itself. The project folder is never excluded as a
				// whole.
				if (folderBrowserDialog.SelectedPath.ToLower().StartsWith(fileInfo.DirectoryName.ToLower().TrimEnd('\\') + "\\") && Operators.CompareString(folderBrowserDialog.SelectedPath.ToLower(), fileInfo.DirectoryName.ToLower(), TextCompare: false) != 0)
				{
					checked
					{
						IEnumerator<FileInfo> enumerator = default(IEnumerator<FileInfo>);
						try
						{
							// The post-lot list is checked first, with an ordinal case-sensitive
							// comparison. A match skips everything else and leads to the
							// Cleanup-list message at the end.
							enumerator = PostLotExcludeFilesAndFolders.GetEnumerator();
							while (enumerator.MoveNext())
							{
								FileInfo current = enumerator.Current;
								if (Operators.CompareString(current.FullName, fileInfo2.FullName, TextCompare: false) == 0)
								{
									text = current.FullName;
									break;
								}
							}
						}
						finally
						{
							if (enumerator != null)
							{
								enumerator.Dispose();
							}
						}
						if (Operators.CompareString(text, fileInfo2.FullName, TextCompare: false) != 0)
						{
							IEnumerator<FileInfo> enumerator2 = default(IEnumerator<FileInfo>);
							try
							{
								// A duplicate in the lot list is reported at once and nothing is
								// added.
								enumerator2 = LotExcludeFilesAndFolders.GetEnumerator();
								while (enumerator2.MoveNext())
								{
									FileInfo current2 = enumerator2.Current;
									if (Operators.CompareString(current2.FullName, fileInfo2.FullName, TextCompare: false) == 0)
									{
										MessageBox.Show("This folder has already been added to the excluded list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
										text = current2.FullName;
										break;
									}
								}
							}
							finally
							{
								if (enumerator2 != null)
								{
									enumerator2.Dispose();
								}
							}
							if (Operators.CompareString(text, fileInfo2.FullName, TextCompare: false) != 0)
							{
								// Each built-in name is compared as parent + name, so a folder
								// with that exact name at any depth is refused. Example: with
								// lspecFile at C:\Jobs\A\garberen.xml, choosing
								// C:\Jobs\A\Sub\SOLVED gives DirectoryName C:\Jobs\A\Sub, which
								// matches. The comparison is binary, so C:\Jobs\A\solved would be
								// added.
								if (Operators.CompareString(folderBrowserDialog.SelectedPath, fileInfo2.DirectoryName + "\\backup", TextCompare: false) == 0)
								{
									MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
								}
								else if (Operators.CompareString(folderBrowserDialog.SelectedPath, fileInfo2.DirectoryName + "\\SOLVED", TextCompare: false) == 0)
								{
									MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
								}
								else if (Operators.CompareString(folderBrowserDialog.SelectedPath, fileInfo2.DirectoryName + "\\SOLVED SETS", TextCompare: false) == 0)
								{
									MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
								}
								else if (Operators.CompareString(folderBrowserDialog.SelectedPath, fileInfo2.DirectoryName + "\\SOLVED SETS(Connect)", TextCompare: false) == 0)
								{
									MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
								}
								else if (Operators.CompareString(folderBrowserDialog.SelectedPath, fileInfo2.DirectoryName + "\\" + GarbeRenDefaults.OptionSetsQCCategory, TextCompare: false) == 0)
								{
									MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
								}
								else
								{
									// A new FileInfo is built from the full path of the chosen
									// folder.
									LotExcludeFilesAndFolders.Add(new FileInfo(fileInfo2.FullName));
								}
							}
						}
						else
						{
							flag = true;
						}
						LotExcludeFilesAndFolders.OrderBy((FileInfo x) => x.Name).ToList();
					}
				}
				else
				{
					// Reached when the chosen folder is outside the lspecFile folder or is that
					// folder itself.
					MessageBox.Show("Project folder must be in same directory as garberen.xml file.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
				}
			}
			// flag is set only when the folder matched the post-lot list.
			if (flag)
			{
				MessageBox.Show("This folder has already been added to the Cleanup list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
			}
		}

		private bool AddLotExcludeFileCommand_CanExecute(object obj)
		{
			return true;
		}

		private void AddLotExcludeFileCommand_Execute(object obj)
		{
			Logger.LogDebug($"{"Settings"}.{"AddLotExcludeFileCommand_Execute"}");
			FileInfo fileInfo = new FileInfo(lspecFile);
			OpenFileDialog openFileDialog = new OpenFileDialog();
			openFileDialog.InitialDirectory = fileInfo.DirectoryName;
			// ProjectFiles is reloaded from lspecFile before the dialog opens, so the project-file
			// check below uses that list and not the grid's earlier contents.
			ProjectFiles = new ObservableCollection<RevitProjectFile>(GarbeRenXml.GetRevitProjectFiles(lspecFile));
			openFileDialog.Multiselect = true;
			checked
			{
				// num indexes FileNames. flag marks backup-pattern names, flag2 marks post-lot
				// matches and flag3 marks files outside the folder. Each flag's message appears at
				// most once, after all files are processed.
				int num = 0;
				bool flag = false;
				bool flag2 = false;
				bool flag3 = false;
				if (openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
				{
					for (; num < openFileDialog.FileNames.Length; num++)
					{
						FileInfo fileInfo2 = new FileInfo(openFileDialog.FileNames[num]);
						string text = "";
						string text2 = "";
						// Only files directly in the garberen.xml folder are accepted
						// (case-insensitive). Files in subfolders set flag3 and are reported once
						// after the loop.
						if (Operators.CompareString(fileInfo2.DirectoryName.ToLower(), fileInfo.DirectoryName.ToLower(), TextCompare: false) == 0)
						{
							IEnumerator<FileInfo> enumerator = default(IEnumerator<FileInfo>);
							try
							{
								// A file already in the post-lot list only sets flag2 and is
								// skipped.
								enumerator = PostLotExcludeFilesAndFolders.GetEnumerator();
								while (enumerator.MoveNext())
								{
									FileInfo current = enumerator.Current;
									if (Operators.CompareString(current.FullName, fileInfo2.FullName, TextCompare: false) == 0)
									{
										text = current.FullName;
										break;
									}
								}
							}
							finally
							{
								if (enumerator != null)
								{
									enumerator.Dispose();
								}
							}
							if (Operators.CompareString(text, fileInfo2.FullName, TextCompare: false) != 0)
							{
								IEnumerator<FileInfo> enumerator2 = default(IEnumerator<FileInfo>);
								try
								{
									// Lot-list duplicates are reported per file, naming the file,
									// unlike the summary messages after the loop.
									enumerator2 = LotExcludeFilesAndFolders.GetEnumerator();
									while (enumerator2.MoveNext())
									{
										FileInfo current2 = enumerator2.Current;
										if (Operators.CompareString(current2.FullName, fileInfo2.FullName, TextCompare: false) == 0)
										{
											MessageBox.Show("This file '" + fileInfo2.Name + "' has already been added to the Cleanup list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
											text = current2.FullName;
											break;
										}
									}
								}
								finally
								{
									if (enumerator2 != null)
									{
										enumerator2.Dispose();
									}
								}
								// Empty on purpose: the duplicate was already reported, so nothing
								// is added.
								if (Operators.CompareString(text, fileInfo2.FullName, TextCompare: false) == 0)
								{
								}
								else if (Operators.CompareString(fileInfo2.Name, "garberen.xml", TextCompare: false) == 0)
								{
									// The settings file itself is refused. The name comparison is
									// case-sensitive.
									MessageBox.Show("This file '" + fileInfo2.Name + "' cannot be added to the excluded list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
								}
								else if (LikeOperator.LikeString(fileInfo2.Name, "*.rvt", CompareMethod.Binary))
								{
									// Worked example: for Tower.0003.rvt, removing from the last
									// dot gives Tower.0003, stripping its extension gives Tower,
									// and the pattern Tower.####.rvt matches because # stands for
									// one digit, so flag is set and the file is not added. For
									// Tower.rvt the pattern does not match.
									string text3 = Path.GetFileNameWithoutExtension(fileInfo2.Name.Remove(fileInfo2.Name.LastIndexOf("."))) + ".";
									if (LikeOperator.LikeString(fileInfo2.Name, text3 + "####.rvt", CompareMethod.Binary))
									{
										flag = true;
									}
									else
									{
										IEnumerator<RevitProjectFile> enumerator3 = default(IEnumerator<RevitProjectFile>);
										try
										{
											enumerator3 = ProjectFiles.GetEnumerator();
											while (enumerator3.MoveNext())
											{
												RevitProjectFile current3 = enumerator3.Current;
												// A file that matches a project file name plus .rvt
												// is handled here. The open document's file is
												// always refused, and any other project file is
												// added only after a Yes answer.
												if (Operators.CompareString(fileInfo2.Name, current3.FileName + ".rvt", TextCompare: false) == 0)
												{
													if (Operators.CompareString(fileInfo2.Name, doc.Title + ".rvt", TextCompare: false) == 0)
													{
														MessageBox.Show("This file '" + fileInfo2.Name + "' cannot be added to the excluded list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
													}
													else if (MessageBox.Show("The file '" + fileInfo2.Name + "' you have selected is a Project File.\r\n\r\nAre you sure you want to exclude this?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
													{
														LotExcludeFilesAndFolders.Add(new FileInfo(fileInfo2.FullName));
													}
													// text2 records the matched name so the add below is
													// skipped whatever the user answered.
													text2 = current3.FileName + ".rvt";
													break;
												}
											}
										}
										finally
										{
											if (enumerator3 != null)
											{
												enumerator3.Dispose();
											}
										}
										// A .rvt file that matches no project file is added
										// without a prompt.
										if (Operators.CompareString(fileInfo2.Name, text2, TextCompare: false) != 0)
										{
											LotExcludeFilesAndFolders.Add(new FileInfo(fileInfo2.FullName));
										}
									}
								}
								else
								{
									// Names that fail the case-sensitive *.rvt match, such as ones
									// ending in .RVT, are added without the backup or project-file
									// checks.
									LotExcludeFilesAndFolders.Add(new FileInfo(fileInfo2.FullName));
								}
							}
							else
							{
								flag2 = true;
							}
							LotExcludeFilesAndFolders.OrderBy((FileInfo x) => x.Name).ToList();
						}
						else
						{
							flag3 = true;
						}
					}
				}
				if (flag2)
				{
					MessageBox.Show("The file(s) selected has already been added to the Cleanup list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
				}
				if (flag)
				{
					MessageBox.Show("Revit backup files should be handled using the Revit Backup File(s) toggle", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
				}
				if (flag3)
				{
					MessageBox.Show("Project files must be in same directory as garberen.xml file.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
				}
			}
		}

		private bool RemoveLotExcludeFilesAndFoldersCommand_CanExecute(object obj)
		{
			// Enabled only when an entry is selected.
			if (lbLotExcludeFilesAndFolders.SelectedItem == null)
			{
				return false;
			}
			return true;
		}

		private void RemoveLotExcludeFilesAndFoldersCommand_Execute(object obj)
		{
			Logger.LogDebug($"{"Settings"}.{"RemoveLotExcludeFilesAndFoldersCommand_Execute"}");
			bool flag = false;
			checked
			{
				// Several selected entries go through a copy of the list; a single entry is
				// removed directly.
				if (lbLotExcludeFilesAndFolders.SelectedItems.Count > 1)
				{
					List<FileInfo> list = LotExcludeFilesAndFolders.ToList();
					// num advances in step with the enumerator, so SelectedItems[num] is the item
					// currently being enumerated.
					int num = default(int);
					IEnumerator enumerator = default(IEnumerator);
					try
					{
						enumerator = lbLotExcludeFilesAndFolders.SelectedItems.GetEnumerator();
						while (enumerator.MoveNext())
						{
							FileInfo fileInfo = (FileInfo)enumerator.Current;
							string text = "";
							// Without an extension the prefix step is skipped, because LastIndexOf
							// would return -1 and Remove would throw. The pattern then becomes
							// ####.rvt.
							if (Operators.CompareString(fileInfo.Extension, "", TextCompare: false) != 0)
							{
								text = Path.GetFileNameWithoutExtension(fileInfo.Name.Remove(fileInfo.Name.LastIndexOf("."))) + ".";
							}
							if (LikeOperator.LikeString(fileInfo.Name, text + "####.rvt", CompareMethod.Binary))
							{
								flag = true;
							}
							else
							{
								// List.Remove matches by reference, since FileInfo does not
								// override Equals. This works because the copy holds the same
								// objects the list box shows.
								list.Remove((FileInfo)lbLotExcludeFilesAndFolders.SelectedItems[num]);
							}
							num++;
						}
					}
					finally
					{
						if (enumerator is IDisposable)
						{
							(enumerator as IDisposable).Dispose();
						}
					}
					// The removals went to a copy, so the lot list is not changed while its
					// selection is being enumerated. It is then rebuilt from the survivors as new
					// FileInfo instances.
					LotExcludeFilesAndFolders.Clear();
					foreach (FileInfo item in list)
					{
						LotExcludeFilesAndFolders.Add(new FileInfo(item.FullName));
					}
				}
				else
				{
					string text2 = "";
					FileInfo selectedFile = (FileInfo)lbLotExcludeFilesAndFolders.SelectedItem;
					if (Operators.CompareString(selectedFile.Extension, "", TextCompare: false) != 0)
					{
						text2 = Path.GetFileNameWithoutExtension(selectedFile.Name.Remove(selectedFile.Name.LastIndexOf("."))) + ".";
					}
					if (LikeOperator.LikeString(selectedFile.Name, text2 + "####.rvt", CompareMethod.Binary))
					{
						flag = true;
					}
					else
					{
						LotExcludeFilesAndFolders.Remove((FileInfo)lbLotExcludeFilesAndFolders.SelectedItem);
					}
				}
				// Backup-pattern entries stay in the list and trigger a single message, however
				// many were selected.
				if (flag)
				{
					MessageBox.Show("Revit backup files should be handled using the Revit Backup File(s) toggle", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
				}
			}
		}

		private bool ClearLotExcludeFilesAndFoldersCommand_CanExecute(object obj)
		{
			// A null IsChecked counts as unchecked, so clearing is disabled only when the backup
			// checkbox is explicitly checked.
			if (cbSolveBackupRVTFile.IsChecked.GetValueOrDefault())
			{
				return false;
			}
			return true;
		}

		private void ClearLotExcludeFilesAndFoldersCommand_Execute(object obj)
		{
			Logger.LogDebug($"{"Settings"}.{"ClearLotExcludeFilesAndFoldersCommand_Execute"}");
			LotExcludeFilesAndFolders.Clear();
		}

		private bool ClearPostLotExcludeFilesAndFoldersCommand_CanExecute(object obj)
		{
			bool? isChecked = cbPostSolveAll.IsChecked;
			bool? flag = cbPostSolveBackupRVTFile.IsChecked;
			// If cbPostSolveAll is true, the result is true. Otherwise it takes the backup
			// checkbox's value. Example: PostSolveAll false and backup null gives null, which
			// counts as unchecked and leaves clearing enabled.
			bool? flag2 = (isChecked.HasValue && isChecked.Value) ? new bool?(true) : flag;
			flag = flag2;
			if (flag.HasValue && flag.GetValueOrDefault())
			{
				return false;
			}
			return true;
		}

		private void ClearPostLotExcludeFilesAndFoldersCommand_Execute(object obj)
		{
			Logger.LogDebug($"{"Settings"}.{"ClearPostLotExcludeFilesAndFoldersCommand_Execute"}");
			PostLotExcludeFilesAndFolders.Clear();
		}

		/// <summary>
		/// Only the file names are compared, ignoring folders and case, so C:\A\x.rvt equals
		/// D:\B\X.RVT. A null on either side returns false, even when both are null.
		/// </summary>
		public bool Equals(FileInfo x, FileInfo y)
		{
			Logger.LogDebug($"{"Settings"}.{"Equals"}");
			if (x == null || y == null)
			{
				return false;
			}
			return x.Name.Equals(y.Name, StringComparison.OrdinalIgnoreCase);
		}

		private void UnCheckSelectedPostLotJobChecked()
		{
			Logger.LogDebug($"{"Settings"}.{"UnCheckSelectedPostLotJobChecked"}");
			// Clears the post-lot list only when it has entries; an empty list is left untouched.
			if (PostLotExcludeFilesAndFolders.Count > 0)
			{
				PostLotExcludeFilesAndFolders.Clear();
			}
		}
	}
}
