/*
 * Code-behind for the Settings window that handles the project file list and the post-LOT cleanup
 * exclude lists. Each public ICommand property wraps a private Execute and CanExecute pair in a
 * RelayCommand, and CanExecute decides from the current grid or list selection or from check box
 * states. Project file handlers open a dialog or ask for confirmation, call SettingTools against
 * the settings file at lspecFile, and then call RefreshProjectFiles to reload the grid. Exclude
 * handlers check each picked file or folder against the folder holding lspecFile and against
 * PostLotExcludeFilesAndFolders and LotExcludeFilesAndFolders before adding it to
 * LotExcludeFilesAndFolders. Failures are reported in message boxes or through the logger, and are
 * not rethrown.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Revit.Helpers;
using GarbeRen.Common.Models;
using GarbeRen.Common;
using GarbeRen.DataIsolation;

namespace GarbeRen.Revit.Views
{
    public partial class Settings : Window
    {
        #region Project File Tab
        /// <summary>
        /// Opens EditProjectFile in add mode: a null OriginalProjectFile and a fresh
        /// RevitProjectFile for the dialog to fill. On OK, the dialog's own lspecFile and
        /// tmpProjectFile values are saved, not this window's fields, so any change the dialog
        /// makes to lspecFile is what reaches SettingTools.
        /// </summary>
        private void AddProjectFile_Execute()
        {
            GarbeRen.Common.Logger.LogDebug($"{"Settings"}.{"AddProjectFile_Execute"}");

            try
            {
                EditProjectFile newEditProjectFile = new EditProjectFile();
                newEditProjectFile.lspecFile = lspecFile;
                newEditProjectFile.OriginalProjectFile = null;
                newEditProjectFile.tmpProjectFile = new RevitProjectFile();
                bool? nullable = newEditProjectFile.ShowDialog();
                // ShowDialog returns a nullable bool, and only true counts as a save. False and
                // null both leave the settings untouched.
                if (nullable == true ? true : false)
                {
                    SettingTools.AddProjectFile(newEditProjectFile.lspecFile, newEditProjectFile.tmpProjectFile);
                    // The grid reloads only after a successful add, so a cancelled dialog leaves
                    // the displayed list as it was.
                    this.RefreshProjectFiles();
                }
            }
            catch (Exception ex)
            {
                // The Visual Basic runtime error state is set before the error dialog and log, and
                // cleared afterwards. The exception stops here and never reaches the command
                // caller.
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                GarbeRen.Common.Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("adding project file");
                GarbeRen.Common.Logger.LogError("AddProjectFile_Execute", ex2);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
		/// Get the EditProjectFile Command.
		/// </summary>
		public ICommand EditProjectFileCommand
        {
            get
            {
                // A new RelayCommand is built on every read of the property. The binding keeps the
                // instance it received, and CanExecute reads the live grid selection each time it
                // is asked.
                return new RelayCommand(
                    param => this.EditProjectFile_Execute(),
                    param => this.EditProjectFile_CanExecute(param)
                );
            }
        }

        /// <summary>
        /// Determines whether can execute this instance [the specified object].
        /// </summary>
        /// <param name="obj">The object.</param>
        private bool EditProjectFile_CanExecute(object obj)
        {
            // Exactly one row must be selected, because Execute works on SelectedItem alone. With
            // zero rows or two or more rows, the command is disabled.
            return this.dgProjectFiles.SelectedItems.Count == 1;
        }

        private void EditProjectFile_Execute()
        {
            GarbeRen.Common.Logger.LogDebug($"{"Settings"}.{"EditProjectFile_Execute"}");
            // The cast assumes the selected row is a RevitProjectFile. CanExecute has already
            // ensured that exactly one row is selected.
            this.EditProjectFile((RevitProjectFile)this.dgProjectFiles.SelectedItem);
        }

        /// <summary>
		/// Get the DeleteProjectFile Command.
		/// </summary>
		public ICommand DeleteProjectFileCommand
        {
            get
            {
                return new RelayCommand(
                    param => this.DeleteProjectFile_Execute(),
                    param => this.DeleteProjectFile_CanExecute(param)
                );
            }
        }

        /// <summary>
        /// Determines whether can execute this instance [the specified object].
        /// </summary>
        /// <param name="obj">The object.</param>
        private bool DeleteProjectFile_CanExecute(object obj)
        {
            // Delete accepts any selection of one row or more, unlike Edit, which needs exactly
            // one.
            return this.dgProjectFiles.SelectedItems.Count > 0;
        }

        private void DeleteProjectFile_Execute()
        {
            GarbeRen.Common.Logger.LogDebug($"{"Settings"}.{"DeleteProjectFile_Execute"}");

            try
            {
                // One confirmation covers every selected row. Answering No deletes nothing and
                // skips the refresh.
                if (MessageBox.Show("Delete selected Project File(s)?", "Delete?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    // The enumerator is declared outside the try so the finally block can dispose
                    // it. Each selected row is deleted from the settings file in turn.
                    IEnumerator enumerator = default(IEnumerator);
                    try
                    {
                        enumerator = this.dgProjectFiles.SelectedItems.GetEnumerator();
                        while (enumerator.MoveNext())
                        {
                            // If a delete throws part way through, the loop stops and control goes
                            // to the catch below. Rows already deleted stay deleted, and the
                            // refresh is skipped.
                            SettingTools.DeleteProjectFile(this.lspecFile, (RevitProjectFile)enumerator.Current);
                        }
                    }
                    finally
                    {
                        // Disposes the enumerator only when it implements IDisposable, the same
                        // cleanup a foreach loop performs.
                        if (enumerator is IDisposable)
                        {
                            (enumerator as IDisposable).Dispose();
                        }
                    }
                    // The grid is refreshed once, after the whole loop, not after each delete.
                    this.RefreshProjectFiles();
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                GarbeRen.Common.Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("deleting project file");
                GarbeRen.Common.Logger.LogError("DeleteProjectFile_Execute", ex2);
                ProjectData.ClearProjectError();
            }
        }

        public ICommand OpenCloudModelProjectFileCommand
        {
            get
            {
                return new RelayCommand(
                    param => this.OpenCloudModelProjectFileCommand_Execute(),
                    param => this.OpenCloudModelProjectFileCommand_CanExecute()
                );
            }
        }

        private bool OpenCloudModelProjectFileCommand_CanExecute()
        {
            // The type test also returns false when nothing is selected, because a null reference
            // is not a RevitProjectFile.
            if(this.dgProjectFiles.SelectedItem is RevitProjectFile)
            {
                RevitProjectFile projectFile = (RevitProjectFile)this.dgProjectFiles.SelectedItem;
                // Only projects flagged as cloud models enable the open command. Local projects
                // keep it disabled.
                if (projectFile.IsCloudModel) return true;
            }

            return false;
        }

        private void OpenCloudModelProjectFileCommand_Execute()
        {
            GarbeRen.Common.Logger.LogDebug($"{"Settings"}.{"OpenCloudModelProjectFileCommand_Execute"}");

            try
            {
                RevitProjectFile projectFile = (RevitProjectFile)this.dgProjectFiles.SelectedItem;
                // Builds a cloud ModelPath from the project and model GUID strings stored on the
                // entry, always in the US cloud region. A string that is not in GUID format makes
                // the Guid constructor throw, which the catch below reports.
                ModelPath mp = ModelPathUtils.ConvertCloudGUIDsToCloudPath(ModelPathUtils.CloudRegionUS, new Guid(projectFile.RevitProjectGuid), new Guid(projectFile.RevitModelGuid));
                // The callback object is handed to Revit along with the open request and is used
                // if the cloud open hits a conflict.
                OpenFromCloudCallback cb = new OpenFromCloudCallback();
                // Opens the model and makes it the active document in the running Revit session.
                // The returned UIDocument is not used further here.
                UIDocument uidoc = this.uiApp.OpenAndActivateDocument(mp, new OpenOptions(), false, cb);
            }
            catch (Exception ex)
            {
                // As in the other handlers, the error is shown, logged and then cleared, so a
                // failed open never escapes the command.
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                GarbeRen.Common.Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("opening the model");
                GarbeRen.Common.Logger.LogError("OpenCloudModelProjectFileCommand_Execute", ex2);
                ProjectData.ClearProjectError();
            }
        }
        #endregion Project File Tab

        #region Post LOT Tab

        /// <summary>
        /// Get the AddLotExcludeFolder Command.
        /// </summary>
        public ICommand AddLotExcludeFolderCommand
        {
            get
            {
                return new RelayCommand(
                    param => this.AddLotExcludeFolderCommand_Execute(param),
                    param => this.AddLotExcludeFolderCommand_CanExecute(param)
                );
            }
        }

        /// <summary>
        /// Determines whether can execute this instance.
        /// </summary>
        /// <param name="obj">The object.</param>
        private bool AddLotExcludeFolderCommand_CanExecute(object obj)
        {
            // The folder command is always enabled; all checks run after a folder has been picked.
            return true;
        }

        /// <summary>
        /// Lets the user pick one subfolder below the garberen.xml folder and adds it to
        /// LotExcludeFilesAndFolders, unless it is already in either list or is one of the default
        /// cleanup folders. A folder already present in PostLotExcludeFilesAndFolders is reported
        /// only once, after all other handling is done.
        /// </summary>
        private void AddLotExcludeFolderCommand_Execute(object obj)
        {
            GarbeRen.Common.Logger.LogDebug($"{"Settings"}.{"AddLotExcludeFolderCommand_Execute"}");
            // lspecFile is the settings file path. Its DirectoryName is the root that every picked
            // folder must sit under.
            FileInfo lspecFileInfo = new FileInfo(this.lspecFile);
            System.Windows.Forms.FolderBrowserDialog folderBrowser = new System.Windows.Forms.FolderBrowserDialog();
            // Set when the folder is already in PostLotExcludeFilesAndFolders. The message is
            // shown at the end of the method, not inside the checks.
            bool lblExists = false;
            // The browser starts in the garberen.xml folder, and only existing folders can be
            // picked.
            folderBrowser.ShowNewFolderButton = false;
            folderBrowser.SelectedPath = lspecFileInfo.DirectoryName;
            if (folderBrowser.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // FileInfo is used on a folder path only for its normalized FullName and for
                // DirectoryName, which is the parent of the picked folder. With garberen.xml in
                // C:\Jobs\A, the test below accepts C:\Jobs\A\Sub. It rejects C:\Jobs\A because
                // that is the folder itself, and rejects C:\Jobs\AB because the prefix being
                // tested ends with a backslash.
                FileInfo filePath = new FileInfo(folderBrowser.SelectedPath);

                // Holds the full path of a matching entry, or stays empty. A match is later
                // detected by comparing it with filePath.FullName.
                string bfExists = "";

                // The chosen folder must be under the garberen.xml folder and not that folder
                // itself. Both checks ignore case.
                if (folderBrowser.SelectedPath.ToLower().StartsWith(lspecFileInfo.DirectoryName.ToLower().TrimEnd('\\') + "\\") && String.CompareOrdinal(folderBrowser.SelectedPath.ToLower(), lspecFileInfo.DirectoryName.ToLower()) != 0)
                {
                    // The duplicate check against the post-LOT list uses an exact ordinal
                    // comparison of full paths, so it is case-sensitive.
                    foreach (var bf in this.PostLotExcludeFilesAndFolders)
                    {
                        if (String.CompareOrdinal(bf.FullName, filePath.FullName) == 0)
                        {
                            bfExists = bf.FullName;
                            break;
                        }
                    }

                    // Reached only when no post-LOT entry matched. The folder is then checked
                    // against the LOT exclude list.
                    if (String.CompareOrdinal(bfExists, filePath.FullName) != 0)
                    {
                        // A duplicate in the LOT list is reported right away and recorded in
                        // bfExists, so the add below is skipped.
                        foreach (var f in this.LotExcludeFilesAndFolders)
                        {
                            if (String.CompareOrdinal(f.FullName, filePath.FullName) == 0)
                            {
                                MessageBox.Show("This folder has already been added to the excluded list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                                bfExists = f.FullName;
                                break;
                            }
                        }

                        // The empty branch means a duplicate was found, and nothing further
                        // happens for this folder.
                        if (String.CompareOrdinal(bfExists, filePath.FullName) == 0)
                        {
                        }
                        else
                        {
                            // Because DirectoryName is the parent of the picked folder, these
                            // tests compare only the folder's own last name, at any depth. For
                            // C:\Jobs\A\X\backup the parent is C:\Jobs\A\X, and C:\Jobs\A\X\backup
                            // matches exactly. The comparison is case-sensitive.
                            if (String.CompareOrdinal(folderBrowser.SelectedPath, $"{filePath.DirectoryName}\\backup") == 0)
                            {
                                MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                            else if (String.CompareOrdinal(folderBrowser.SelectedPath, $"{filePath.DirectoryName}\\SOLVED") == 0)
                            {
                                MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                            else if (String.CompareOrdinal(folderBrowser.SelectedPath, $"{filePath.DirectoryName}\\SOLVED SETS") == 0)
                            {
                                MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                            else if (String.CompareOrdinal(folderBrowser.SelectedPath, $"{filePath.DirectoryName}\\SOLVED SETS(Connect)") == 0)
                            {
                                MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                            else if (String.CompareOrdinal(folderBrowser.SelectedPath, $"{filePath.DirectoryName}\\{GarbeRenDefaults.OptionSetsQCCategory}") == 0)
                            {
                                MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                            else
                            {
                                // A fresh FileInfo built from the normalized full path is stored,
                                // not the one used for the checks.
                                this.LotExcludeFilesAndFolders.Add(new FileInfo(filePath.FullName));
                            }
                        }
                    }
                    else
                    {
                        lblExists = true;
                    }

                    this.LotExcludeFilesAndFolders.OrderBy(x => x.Name).ToList(); ;
                }
                else
                {
                    // Shown when the folder lies outside the garberen.xml folder or is that folder
                    // itself.
                    MessageBox.Show("Project folder must be in same directory as garberen.xml file.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }

            // Deferred message for a folder that was already in the post-LOT list.
            if (lblExists)
                MessageBox.Show("This folder has already been added to the Cleanup list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
        }
        #endregion

        #region Post LOT Tab

        /// <summary>
		/// Get the AddLotExcludeFile Command.
		/// </summary>
		public ICommand AddLotExcludeFileCommand
        {
            // As with the folder command, a new RelayCommand is returned on each read of the
            // property.
            get
            {
                return new RelayCommand(
                    param => this.AddLotExcludeFileCommand_Execute(param),
                    param => this.AddLotExcludeFileCommand_CanExecute(param)
                );
            }
        }

        /// <summary>
        /// Determines whether can execute this instance [the specified object].
        /// </summary>
        /// <param name="obj">The object.</param>
        private bool AddLotExcludeFileCommand_CanExecute(object obj)
        {
            // Always enabled; every check runs per file after the dialog closes.
            return true;
        }

        /// <summary>
        /// Adds one or more picked files to LotExcludeFilesAndFolders. Each file is checked on its
        /// own, so one rejected file does not stop the others. Files outside the garberen.xml
        /// folder, files already in the post-LOT list, and Revit backup files only set flags. Each
        /// flag produces at most one message after the loop, however many files raised it.
        /// </summary>
        private void AddLotExcludeFileCommand_Execute(object obj)
        {
            GarbeRen.Common.Logger.LogDebug($"{"Settings"}.{"AddLotExcludeFileCommand_Execute"}");
            FileInfo lspecFileInfo = new FileInfo(this.lspecFile);
            System.Windows.Forms.OpenFileDialog fileDialog = new System.Windows.Forms.OpenFileDialog();
            fileDialog.InitialDirectory = lspecFileInfo.DirectoryName;
            // Reload project files from garberen.xml so each selected .rvt name can be checked
            // against the current project list.
            ProjectFiles = new ObservableCollection<RevitProjectFile>(GarbeRenXml.GetRevitProjectFiles(this.lspecFile));

            // With several files selected, FileNames holds all of them, and the while loop visits
            // them in order using i.
            fileDialog.Multiselect = true;
            int i = 0;
            // These three flags collect problems across all picked files. Each one is shown at
            // most once after the loop.
            bool lblExists = false;
            bool isBackup = false;
            bool isProjectFile = false;
            if ((fileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK))
            {
                while (i < fileDialog.FileNames.Length)
                {
                    // The folder test below is case-insensitive and needs an exact folder match,
                    // so files in subfolders are rejected as well.
                    FileInfo filePath = new FileInfo(fileDialog.FileNames[i]);
                    string bfExists = "";
                    string pfExists = "";
                    // Only files sitting directly in the garberen.xml folder are accepted. Anything
                    // else sets a flag that shows one combined message after the loop.
                    if (String.CompareOrdinal(filePath.DirectoryName.ToLower(), lspecFileInfo.DirectoryName.ToLower()) == 0)
                    {

                        // The check against the post-LOT list compares full paths exactly, the
                        // same as in the folder handler.
                        foreach (var bf in this.PostLotExcludeFilesAndFolders)
                        {
                            if (String.CompareOrdinal(bf.FullName, filePath.FullName) == 0)
                            {
                                bfExists = bf.FullName;
                                break;
                            }
                        }

                        if (String.CompareOrdinal(bfExists, filePath.FullName) != 0)
                        {

                            // A duplicate in the LOT list is reported per file, naming the file,
                            // and then skipped.
                            foreach (var f in this.LotExcludeFilesAndFolders)
                            {
                                if (String.CompareOrdinal(f.FullName, filePath.FullName) == 0)
                                {
                                    MessageBox.Show($"This file '{filePath.Name}' has already been added to the Cleanup list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                                    bfExists = f.FullName;
                                    break;
                                }
                            }

                            if (String.CompareOrdinal(bfExists, filePath.FullName) == 0)
                            {
                            }
                            else
                            {
                                // The settings file itself can never be excluded. The test is an
                                // exact, case-sensitive name comparison.
                                if (String.CompareOrdinal(filePath.Name, "garberen.xml") == 0)
                                {
                                    MessageBox.Show($"This file '{filePath.Name}' cannot be added to the excluded list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                                }
                                else if (LikeOperator.LikeString(filePath.Name, "*.rvt", CompareMethod.Binary))
                                {
                                    // Removes the extension, then one more dotted segment, and
                                    // appends a dot. Tower.0003.rvt becomes Tower.0003, then
                                    // Tower, then "Tower.". Tower.rvt becomes Tower, stays Tower,
                                    // then "Tower.".
                                    string BackupFileString = $"{Path.GetFileNameWithoutExtension(filePath.Name.Remove(filePath.Name.LastIndexOf(".")))}.";
                                    // In the Like pattern each # matches a single digit, so
                                    // Tower.0003.rvt matches "Tower.####.rvt" and Tower.rvt does
                                    // not. The Binary compare method makes the match
                                    // case-sensitive.
                                    if (LikeOperator.LikeString(filePath.Name, BackupFileString + "####.rvt", CompareMethod.Binary))
                                    {
                                        // Backup-style files are never added here. They only
                                        // trigger the message shown after the loop.
                                        isBackup = true;
                                    }
                                    else
                                    {

                                        // ProjectFiles was reloaded from garberen.xml at the start
                                        // of the method, so this check uses the settings as they
                                        // are on disk.
                                        foreach (var pf in this.ProjectFiles)
                                        {
                                            if (String.CompareOrdinal(filePath.Name, pf.FileName + ".rvt") == 0)
                                            {
                                                // The project whose file name equals doc.Title plus
                                                // .rvt is refused outright, without any prompt.
                                                if (String.CompareOrdinal(filePath.Name, doc.Title + ".rvt") == 0)
                                                {
                                                    MessageBox.Show($"This file '{filePath.Name}' cannot be added to the excluded list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                                                }
                                                else
                                                {
                                                    // Any other listed project file is added only if the
                                                    // user confirms. Answering No skips the file
                                                    // silently.
                                                    if (MessageBox.Show($"The file '{filePath.Name}' you have selected is a Project File.\r\n\r\nAre you sure you want to exclude this?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                                                        LotExcludeFilesAndFolders.Add(new FileInfo(filePath.FullName));
                                                }
                                                // Records the match so the plain add below is
                                                // skipped, whatever the answer to the prompt.
                                                pfExists = pf.FileName + ".rvt";
                                                break;
                                            }

                                        }
                                        // An .rvt file that matched no project entry is added as
                                        // an ordinary file.
                                        if (String.CompareOrdinal(filePath.Name, pfExists) != 0)
                                            this.LotExcludeFilesAndFolders.Add(new FileInfo(filePath.FullName));
                                    }
                                }
                                else
                                {
                                    // Files that are neither garberen.xml nor .rvt are added
                                    // without any further check.
                                    this.LotExcludeFilesAndFolders.Add(new FileInfo(filePath.FullName));
                                }
                            }
                        }
                        else
                        {
                            // The file is already in the post-LOT list. This is reported once
                            // after the loop.
                            lblExists = true;
                        }

                        this.LotExcludeFilesAndFolders.OrderBy(x => x.Name).ToList(); ;
                    }
                    else
                    {
                        // The file lies outside the garberen.xml folder. The flag triggers the
                        // folder message after the loop.
                        isProjectFile = true;
                    }

                    i += 1;
                }
            }

            // Deferred messages are shown in a fixed order: duplicates first, then backups, then
            // the folder rule.
            if (lblExists)
                MessageBox.Show("The file(s) selected has already been added to the Cleanup list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
            if (isBackup)
                MessageBox.Show("Revit backup files should be handled using the Revit Backup File(s) toggle", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
            if (isProjectFile)
                MessageBox.Show($"Project files must be in same directory as garberen.xml file.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
        }
        #endregion

        #region Post LOT Tab

        /// <summary>
		/// Get the RemoveLotExcludeFilesAndFolders Command.
		/// </summary>
		public ICommand RemoveLotExcludeFilesAndFoldersCommand
        {
            get
            {
                return new RelayCommand(
                    param => this.RemoveLotExcludeFilesAndFoldersCommand_Execute(param),
                    param => this.RemoveLotExcludeFilesAndFoldersCommand_CanExecute(param)
                );
            }
        }

        /// <summary>
        /// Determines whether can execute this instance [the specified object].
        /// </summary>
        /// <param name="obj">The object.</param>
        private bool RemoveLotExcludeFilesAndFoldersCommand_CanExecute(object obj)
        {
            // Enabled whenever the list box has at least one selected entry.
            if (this.lbLotExcludeFilesAndFolders.SelectedItem == null) return false;
            return true;
        }

        /// <summary>
        /// Removes the selected entries from LotExcludeFilesAndFolders, except entries whose names
        /// look like numbered Revit backups. Those stay in the list and trigger a single message at
        /// the end.
        /// </summary>
        private void RemoveLotExcludeFilesAndFoldersCommand_Execute(object obj)
        {
            GarbeRen.Common.Logger.LogDebug($"{"Settings"}.{"RemoveLotExcludeFilesAndFoldersCommand_Execute"}");
            bool pfExists = false;
            // With several entries selected, removals are made on a copy, and the list is then
            // rebuilt from that copy.
            if (this.lbLotExcludeFilesAndFolders.SelectedItems.Count > 1)
            {
                // Working on a copy keeps LotExcludeFilesAndFolders unchanged while the selection
                // is being enumerated.
                List<FileInfo> tmpLotExcludeFilesAndFolders = this.LotExcludeFilesAndFolders.ToList();
                // Counts alongside the enumerator, so SelectedItems[RemoveCount] is the same entry
                // as enumerator.Current.
                int RemoveCount = 0;
                IEnumerator enumerator = default(IEnumerator);
                try
                {
                    enumerator = this.lbLotExcludeFilesAndFolders.SelectedItems.GetEnumerator();
                    while (enumerator.MoveNext())
                    {
                        FileInfo fileInfo = (FileInfo)enumerator.Current;

                        string fileName = "";

                        // An entry with no extension, such as a folder, keeps fileName empty, and
                        // the pattern becomes "####.rvt". For Tower.0003.rvt the prefix is
                        // "Tower.", so the entry matches and is kept.
                        if (String.CompareOrdinal(fileInfo.Extension, "") != 0)
                            fileName = $"{Path.GetFileNameWithoutExtension(fileInfo.Name.Remove(fileInfo.Name.LastIndexOf(".")))}.";
                        if (LikeOperator.LikeString(fileInfo.Name, fileName + "####.rvt", CompareMethod.Binary))
                        {
                            // The backup entry is left in place, and only the flag for the final
                            // message is set.
                            pfExists = true;
                        }
                        else
                        {
                            tmpLotExcludeFilesAndFolders.Remove((FileInfo)this.lbLotExcludeFilesAndFolders.SelectedItems[RemoveCount]);
                        }
                        RemoveCount += 1;
                    }
                }
                finally
                {
                    if (enumerator is IDisposable)
                    {
                        (enumerator as IDisposable).Dispose();
                    }
                }
                // The list is cleared and refilled with new FileInfo objects built from the copy's
                // full paths.
                this.LotExcludeFilesAndFolders.Clear();
                foreach (var tmpfile in tmpLotExcludeFilesAndFolders)
                {
                    this.LotExcludeFilesAndFolders.Add(new FileInfo(tmpfile.FullName));
                }
            }
            else
            {
                // With one entry selected, the same backup test decides whether SelectedItem is
                // removed directly from the collection.
                string fileName = "";
                FileInfo fileInfo = (FileInfo)this.lbLotExcludeFilesAndFolders.SelectedItem;
                if (String.CompareOrdinal(fileInfo.Extension, "") != 0)
                    fileName = $"{Path.GetFileNameWithoutExtension(fileInfo.Name.Remove(fileInfo.Name.LastIndexOf(".")))}.";
                if (LikeOperator.LikeString(fileInfo.Name, fileName + "####.rvt", CompareMethod.Binary))
                {
                    pfExists = true;
                }
                else
                {
                    this.LotExcludeFilesAndFolders.Remove((FileInfo)this.lbLotExcludeFilesAndFolders.SelectedItem);
                }
            }
            // One message covers however many backup entries were skipped.
            if (pfExists)
                MessageBox.Show("Revit backup files should be handled using the Revit Backup File(s) toggle", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
        }
        #endregion

        #region Post LOT Tab

        /// <summary>
		/// Get the ClearLotExcludeFilesAndFolders Command.
		/// </summary>
		public ICommand ClearLotExcludeFilesAndFoldersCommand
        {
            get
            {
                return new RelayCommand(
                    param => this.ClearLotExcludeFilesAndFoldersCommand_Execute(param),
                    param => this.ClearLotExcludeFilesAndFoldersCommand_CanExecute(param)
                );
            }
        }

        /// <summary>
        /// Determines whether can execute this instance [the specified object].
        /// </summary>
        /// <param name="obj">The object.</param>
        private bool ClearLotExcludeFilesAndFoldersCommand_CanExecute(object obj)
        {
            // Clearing is disabled while cbSolveBackupRVTFile is checked. A null check state
            // counts as unchecked.
            bool? b = this.cbSolveBackupRVTFile.IsChecked;
            if (b.GetValueOrDefault() == true) return false;

            return true;
        }

        private void ClearLotExcludeFilesAndFoldersCommand_Execute(object obj)
        {
            GarbeRen.Common.Logger.LogDebug($"{"Settings"}.{"ClearLotExcludeFilesAndFoldersCommand_Execute"}");
            // Removes every entry with no confirmation and no backup test, unlike the remove
            // command.
            this.LotExcludeFilesAndFolders.Clear();
        }
        #endregion

        #region Post LOT Tab

        /// <summary>
		/// Get the ClearPostLotExcludeFilesAndFolders Command.
		/// </summary>
		public ICommand ClearPostLotExcludeFilesAndFoldersCommand
        {
            get
            {
                return new RelayCommand(
                    param => this.ClearPostLotExcludeFilesAndFoldersCommand_Execute(param),
                    param => this.ClearPostLotExcludeFilesAndFoldersCommand_CanExecute(param)
                );
            }
        }

        /// <summary>
        /// Determines whether can execute this instance [the specified object].
        /// </summary>
        /// <param name="obj">The object.</param>
        private bool ClearPostLotExcludeFilesAndFoldersCommand_CanExecute(object obj)
        {
            // Disabled when either check box is checked. A null state counts as unchecked.
            bool? b = this.cbPostSolveAll.IsChecked;
            bool? c = this.cbPostSolveBackupRVTFile.IsChecked;
            if (b.GetValueOrDefault() == true || c.GetValueOrDefault() == true) return false;
            return true;
        }

        private void ClearPostLotExcludeFilesAndFoldersCommand_Execute(object obj)
        {
            GarbeRen.Common.Logger.LogDebug($"{"Settings"}.{"ClearPostLotExcludeFilesAndFoldersCommand_Execute"}");
            // Empties the post-LOT exclude list in one step, with no confirmation.
            this.PostLotExcludeFilesAndFolders.Clear();
        }
        #endregion

        #region Post LOT Tab

        /// <summary>
        /// Compares file names only, ignoring case and folder, so C:\A\x.rvt and D:\B\X.RVT are
        /// equal. If either argument is null the result is false, even when both are null.
        /// </summary>
        public bool Equals(FileInfo x, FileInfo y)
        {
            GarbeRen.Common.Logger.LogDebug($"{"Settings"}.{"Equals"}");
            if (x == null || y == null)
                return false;

            return x.Name.Equals(y.Name, StringComparison.OrdinalIgnoreCase);
        }
        #endregion

        #region Post LOT Tab

        /// <summary>
        /// Empties the post-LOT exclude list only when it has at least one entry. An empty list is
        /// left untouched.
        /// </summary>
        private void UnCheckSelectedPostLotJobChecked()
        {
            GarbeRen.Common.Logger.LogDebug($"{"Settings"}.{"UnCheckSelectedPostLotJobChecked"}");
            if (this.PostLotExcludeFilesAndFolders.Count > 0)
                this.PostLotExcludeFilesAndFolders.Clear();
        }
        #endregion
    }
}
