/*
 * Keeps two exclusion lists, LotExcludeFilesAndFolders and PostLotExcludeFilesAndFolders, in step
 * with the files and folders beside the spec file and with the window's check boxes. Both lists
 * hold FileInfo objects for files and folders alike, and entries are compared by full path or by
 * name as plain case-sensitive strings. CheckSelectedPostLotJobChecked first prunes the lot list
 * to entries still on disk and, under select-all, fills the post-lot list with everything else in
 * the folder except a set of default folders. Each backup toggle adds every Revit backup file on
 * disk to one list or strips backups from it, and disables the other list's backup check box while
 * it is on. The add commands take files directly in the spec folder or folders below it, and
 * report rejected picks by message box.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using System;
using System.Linq;
using System.Runtime.Versioning;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Views
{
    public partial class Settings : System.Windows.Window, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    {
        /// <summary>
        /// Reads lspecFile, both lists and CleanUpSettings.IsSelectAllSelected, and writes
        /// cbPostSolveBackupRVTFile.IsEnabled. When LotExcludeFilesAndFolders is null, both list
        /// passes are skipped and only the check box step runs.
        /// </summary>
        private void CheckSelectedPostLotJobChecked()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(CheckSelectedPostLotJobChecked)}");

            // Only the folder part of the spec path is used. GetFiles and GetDirectories list just
            // the top level of that folder, so nested files never enter either list through this
            // method.
            System.IO.FileInfo specFileInfo = new System.IO.FileInfo(lspecFile);

            // Holds a backup name pattern during the first pass and a matched full path during the
            // select-all pass. It keeps its value between iterations, which still works because a
            // path left over from an earlier file can never equal the current file's path.
            String tempLotFilename = "";
            // Starts empty and holds the last lot entry whose full path matched a folder in the
            // select-all pass.
            String tempLotFolderName = "";

            // Matches are collected here and copied into the lot list only after both scans,
            // because changing an ObservableCollection while a foreach enumerates it throws.
            System.Collections.ObjectModel.ObservableCollection<System.IO.FileInfo> tempLotFileInfoCollection = new System.Collections.ObjectModel.ObservableCollection<System.IO.FileInfo>();


            if (LotExcludeFilesAndFolders != null)
            {

                // Each file in the spec folder is tested against each lot entry. A file is kept
                // when its name equals an entry's name, or when the entry is a .rvt file and the
                // disk file is one of its numbered backups.
                foreach (System.IO.FileInfo fileOrDir in specFileInfo.Directory.GetFiles())
                {
                    foreach (System.IO.FileInfo tmpLotFileInfo in LotExcludeFilesAndFolders)
                    {
                        tempLotFilename = "";

                        // Extension is compared case-sensitively, so an entry ending in ".RVT"
                        // only gets the exact-name test below.
                        if (tmpLotFileInfo.Extension == ".rvt")
                        {
                            // Strips the extension, then one more extension, then appends a dot.
                            // Example: "House.0001.rvt" becomes "House.0001", then "House", then
                            // "House."; "House.rvt" also ends as "House.", so an entry for the
                            // main model and an entry for any of its backups give the same
                            // pattern.
                            tempLotFilename = System.IO.Path.GetFileNameWithoutExtension(tmpLotFileInfo.Name.Remove(tmpLotFileInfo.Name.LastIndexOf("."))) + ".";
                            // In a Like pattern each # matches exactly one digit, so
                            // "House.####.rvt" matches "House.0003.rvt" but not "House.12345.rvt"
                            // or "House.rvt". CompareMethod.Binary makes the match case-sensitive.
                            if (fileOrDir.Name is string fileOrDirName && Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(fileOrDirName, tempLotFilename + "####.rvt", Microsoft.VisualBasic.CompareMethod.Binary))
                            {
                                // A new FileInfo is built from the disk path, so the rebuilt list
                                // holds the file's real location rather than the entry's.
                                tempLotFileInfoCollection.Add(new System.IO.FileInfo(fileOrDir.FullName));
                                // Leaving the inner loop adds each backup file at most once, even
                                // when several lot entries give the same pattern.
                                break;
                            }
                            else if (fileOrDir.Name == tmpLotFileInfo.Name)
                            {
                                // Reached for the exact name of a .rvt entry that is not one of
                                // its backups, such as "House.rvt" itself; this branch does not
                                // leave the loop.
                                tempLotFileInfoCollection.Add(new System.IO.FileInfo(fileOrDir.FullName));
                            }
                        }
                        else if (fileOrDir.Name == tmpLotFileInfo.Name)
                        {
                            tempLotFileInfoCollection.Add(new System.IO.FileInfo(fileOrDir.FullName));
                        }
                    }
                }

                // Folders are matched by exact name only; the backup pattern plays no part for
                // them.
                foreach (System.IO.DirectoryInfo fileOrDir in specFileInfo.Directory.GetDirectories())
                {
                    foreach (System.IO.FileInfo tmpLotFileInfo in LotExcludeFilesAndFolders)
                    {
                        if (fileOrDir.Name == tmpLotFileInfo.Name)
                        {
                            // Folders are stored as FileInfo built from the folder path, the same
                            // type the lists use for files.
                            tempLotFileInfoCollection.Add(new System.IO.FileInfo(fileOrDir.FullName));
                        }
                    }
                }

                // Entries whose names matched nothing on disk drop out here, and the rebuilt list
                // follows the folder listing's order rather than the old list's.
                LotExcludeFilesAndFolders.Clear();
                foreach (System.IO.FileInfo tmpLotFileInfo in tempLotFileInfoCollection)
                {
                    LotExcludeFilesAndFolders.Add(new System.IO.FileInfo(tmpLotFileInfo.FullName));
                }
            }


            // With select-all, the post-lot list becomes every top-level file and folder of the
            // spec folder that is not in the lot list, minus the default folders.
            if (CleanUpSettings.IsSelectAllSelected)
            {
                if (LotExcludeFilesAndFolders != null)
                {
                    // Earlier post-lot entries are discarded, so manual additions do not survive a
                    // select-all pass.
                    PostLotExcludeFilesAndFolders.Clear();


                    // Files are compared by full path, case-sensitively, and every file qualifies,
                    // Revit backups included.
                    foreach (System.IO.FileInfo fileInfo in specFileInfo.Directory.GetFiles())
                    {
                        foreach (System.IO.FileInfo lotFileInfo in LotExcludeFilesAndFolders)
                        {
                            if (lotFileInfo.FullName == fileInfo.FullName)
                            {
                                tempLotFilename = lotFileInfo.FullName;
                                break;
                            }
                        }
                        // Example: with "P\House.rvt" in the lot list, the file "P\House.rvt" sets
                        // tempLotFilename to its own path and is skipped, while "P\Notes.txt"
                        // finds no match, leaves the earlier path in place and is added.
                        if (tempLotFilename != fileInfo.FullName)
                        {
                            PostLotExcludeFilesAndFolders.Add(new System.IO.FileInfo(fileInfo.FullName));
                        }
                    }

                    foreach (System.IO.DirectoryInfo dirInfo in specFileInfo.Directory.GetDirectories())
                    {
                        foreach (System.IO.FileInfo lotFileInfo in LotExcludeFilesAndFolders)
                        {
                            if (lotFileInfo.FullName == dirInfo.FullName)
                            {
                                tempLotFolderName = lotFileInfo.FullName;
                                break;
                            }
                        }
                        // A folder already in the lot list is skipped by the empty branch.
                        if (tempLotFolderName == dirInfo.FullName)
                        {
                        }
                        else
                        {
                            // Five named folders directly under the spec folder are kept out of
                            // the post-lot list. The comparison is exact, so a folder named
                            // "Backup" is not equal to "\backup" and is added.
                            if (dirInfo.FullName == specFileInfo.DirectoryName + "\\SOLVED")
                            {

                            }
                            else if (dirInfo.FullName == specFileInfo.DirectoryName + "\\backup")
                            {

                            }
                            else if (dirInfo.FullName == specFileInfo.DirectoryName + "\\SOLVED SETS")
                            {

                            }
                            else if (dirInfo.FullName == specFileInfo.DirectoryName + "\\SOLVED SETS(Connect)")
                            {

                            }
                            else if (dirInfo.FullName == specFileInfo.DirectoryName + "\\" + GarbeRenDefaults.OptionSetsQCCategory)
                            {

                            }
                            else
                            {
                                PostLotExcludeFilesAndFolders.Add(new System.IO.FileInfo(dirInfo.FullName));
                            }
                        }
                    }
                }
                // Under select-all this check box is disabled whatever the lists hold, even when
                // the lot list is null.
                cbPostSolveBackupRVTFile.IsEnabled = false;
            }
            else // is not select all
            {
                // Re-enabled only when cbSolveBackupRVTFile is explicitly unchecked; true or an
                // indeterminate null leaves the current state, so the post-lot backup toggle stays
                // unavailable while the lot backup toggle is on.
                if ((cbSolveBackupRVTFile.IsChecked is bool isChecked) && !isChecked)
                    cbPostSolveBackupRVTFile.IsEnabled = true;
            }

            if (PostLotExcludeFilesAndFolders is not null)
                PostLotExcludeFilesAndFolders.OrderBy<System.IO.FileInfo, string>(x => x.Name).ToList();
        }
        /// <summary>
        /// Adds or strips Revit backup files in the post-lot list according to
        /// CleanUpSettings.IsPostBackupRevitFilesSelected, and enables cbSolveBackupRVTFile only
        /// while that setting is off. Nothing happens when PostLotExcludeFilesAndFolders is null.
        /// </summary>
        private void CheckPostLotBackupRVTFileChecked()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(CheckPostLotBackupRVTFileChecked)}");

            // tmpFileInfoCollection builds the new list when the setting is on and
            // tempFileInfoCollection when it is off; each is copied back only after enumeration of
            // the live list ends.
            System.Collections.ObjectModel.ObservableCollection<System.IO.FileInfo> tmpFileInfoCollection = new System.Collections.ObjectModel.ObservableCollection<System.IO.FileInfo>();
            System.Collections.ObjectModel.ObservableCollection<System.IO.FileInfo> tempFileInfoCollection = new System.Collections.ObjectModel.ObservableCollection<System.IO.FileInfo>();
            System.IO.FileInfo specFileInfo = new System.IO.FileInfo(lspecFile);

            if (PostLotExcludeFilesAndFolders != null)
            {
                if (CleanUpSettings.IsPostBackupRevitFilesSelected)
                {
                    // Backups come from the disk scan first, so after the copy they lead the list
                    // ahead of the surviving entries.
                    tmpFileInfoCollection.Clear();
                    foreach (System.IO.FileInfo fileInfo in specFileInfo.Directory.GetFiles())
                    {
                        var tmpName = "";
                        // A backup here is a .rvt name with a dot and four digits before the
                        // extension, the same pattern test as in CheckSelectedPostLotJobChecked:
                        // "House.0002.rvt" is added, "House.rvt" is not.
                        if (fileInfo.Extension == ".rvt")
                        {
                            tmpName = System.IO.Path.GetFileNameWithoutExtension(fileInfo.Name.Remove(fileInfo.Name.LastIndexOf("."))) + ".";
                            if (fileInfo.Name is string fileInfoName && Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(fileInfoName, tmpName + "####.rvt", Microsoft.VisualBasic.CompareMethod.Binary))
                                tmpFileInfoCollection.Add(new System.IO.FileInfo(fileInfo.FullName));
                        }
                    }

                    // Existing backup entries are dropped and all others kept, so backups already
                    // listed are not doubled and a backup no longer on disk disappears.
                    foreach (System.IO.FileInfo tmpFileInfo in PostLotExcludeFilesAndFolders)
                    {
                        var tmpName = "";
                        if (tmpFileInfo.Extension == ".rvt")
                        {
                            tmpName = System.IO.Path.GetFileNameWithoutExtension(tmpFileInfo.Name.Remove(tmpFileInfo.Name.LastIndexOf("."))) + ".";
                            if (tmpFileInfo.Name is string tmpFileName && Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(tmpFileName, tmpName + "####.rvt", Microsoft.VisualBasic.CompareMethod.Binary))
                            {

                            }
                            else
                            {
                                tmpFileInfoCollection.Add(new System.IO.FileInfo(tmpFileInfo.FullName));
                            }
                        }
                        else
                        {
                            tmpFileInfoCollection.Add(new System.IO.FileInfo(tmpFileInfo.FullName));
                        }
                    }
                    PostLotExcludeFilesAndFolders.Clear();
                    foreach (System.IO.FileInfo tmpFileInfo in tmpFileInfoCollection)
                    {
                        PostLotExcludeFilesAndFolders.Add(new System.IO.FileInfo(tmpFileInfo.FullName));
                    }
                    // While post-lot backups are on, the lot backup check box is disabled, keeping
                    // the two backup toggles from being on together.
                    cbSolveBackupRVTFile.IsEnabled = false;
                }
                else
                {
                    // Switching off removes every backup-pattern entry, whether it came from this
                    // toggle or from a select-all pass; non-.rvt entries and main .rvt files stay.
                    foreach (System.IO.FileInfo fileInfo in PostLotExcludeFilesAndFolders)
                    {
                        var tmpName = "";
                        if (fileInfo.Extension == ".rvt")
                        {
                            tmpName = System.IO.Path.GetFileNameWithoutExtension(fileInfo.Name.Remove(fileInfo.Name.LastIndexOf("."))) + ".";
                            if (fileInfo.Name is string fileInfoName && Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(fileInfoName, tmpName + "####.rvt", Microsoft.VisualBasic.CompareMethod.Binary))
                            {

                            }
                            else
                            {
                                tempFileInfoCollection.Add(new System.IO.FileInfo(fileInfo.FullName));
                            }
                        }
                        else
                        {
                            tempFileInfoCollection.Add(new System.IO.FileInfo(fileInfo.FullName));
                        }
                    }
                    PostLotExcludeFilesAndFolders.Clear();
                    foreach (System.IO.FileInfo tmpFileInfo in tempFileInfoCollection)
                    {
                        PostLotExcludeFilesAndFolders.Add(new System.IO.FileInfo(tmpFileInfo.FullName));
                    }
                    // CheckLotBackupRVTFileChecked writes the opposite check box the same way, so
                    // each toggle governs the other's availability.
                    cbSolveBackupRVTFile.IsEnabled = true;
                }

                PostLotExcludeFilesAndFolders.OrderBy<System.IO.FileInfo, string>(x => x.Name).ToList();
            }
        }
        /// <summary>
        /// Same steps as CheckPostLotBackupRVTFileChecked, applied to LotExcludeFilesAndFolders
        /// under CleanUpSettings.IsBackupRevitFilesSelected, toggling cbPostSolveBackupRVTFile
        /// instead. Nothing happens when the lot list is null.
        /// </summary>
        private void CheckLotBackupRVTFileChecked()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(CheckLotBackupRVTFileChecked)}");

            System.Collections.ObjectModel.ObservableCollection<System.IO.FileInfo> tmpFileInfoCollection = new System.Collections.ObjectModel.ObservableCollection<System.IO.FileInfo>();
            System.Collections.ObjectModel.ObservableCollection<System.IO.FileInfo> tempFileInfoCollection = new System.Collections.ObjectModel.ObservableCollection<System.IO.FileInfo>();
            System.IO.FileInfo specFileInfo = new System.IO.FileInfo(lspecFile);

            if (LotExcludeFilesAndFolders != null)
            {
                if (CleanUpSettings.IsBackupRevitFilesSelected)
                {
                    tmpFileInfoCollection.Clear();
                    // Collects the current backup files from the top level of the spec folder
                    // before the surviving lot entries are appended.
                    foreach (System.IO.FileInfo fileInfo in specFileInfo.Directory.GetFiles())
                    {
                        var tmpName = "";
                        if (fileInfo.Extension == ".rvt")
                        {
                            tmpName = System.IO.Path.GetFileNameWithoutExtension(fileInfo.Name.Remove(fileInfo.Name.LastIndexOf("."))) + ".";
                            if (fileInfo.Name is string fileInfoName && Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(fileInfoName, tmpName + "####.rvt", Microsoft.VisualBasic.CompareMethod.Binary))
                                tmpFileInfoCollection.Add(new System.IO.FileInfo(fileInfo.FullName));
                        }
                    }

                    // Backup-pattern entries are left out because the disk scan above already
                    // supplied the current backups.
                    foreach (System.IO.FileInfo tmpFileInfo in LotExcludeFilesAndFolders)
                    {
                        var tmpName = "";
                        if (tmpFileInfo.Extension == ".rvt")
                        {
                            tmpName = System.IO.Path.GetFileNameWithoutExtension(tmpFileInfo.Name.Remove(tmpFileInfo.Name.LastIndexOf("."))) + ".";
                            if (tmpFileInfo.Name is string tmpFileName && Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(tmpFileName, tmpName + "####.rvt", Microsoft.VisualBasic.CompareMethod.Binary))
                            {

                            }
                            else
                            {
                                tmpFileInfoCollection.Add(new System.IO.FileInfo(tmpFileInfo.FullName));
                            }
                        }
                        else
                        {
                            tmpFileInfoCollection.Add(new System.IO.FileInfo(tmpFileInfo.FullName));
                        }
                    }
                    LotExcludeFilesAndFolders.Clear();
                    foreach (System.IO.FileInfo tmpFileInfo in tmpFileInfoCollection)
                    {
                        LotExcludeFilesAndFolders.Add(new System.IO.FileInfo(tmpFileInfo.FullName));
                    }
                    // CheckSelectedPostLotJobChecked also writes this check box, so whichever of
                    // the two runs last decides its state.
                    cbPostSolveBackupRVTFile.IsEnabled = false;
                }
                else
                {
                    // Turning the setting off removes every backup-pattern entry from the lot list
                    // and keeps everything else in its order.
                    foreach (System.IO.FileInfo fileInfo in LotExcludeFilesAndFolders)
                    {
                        var tmpName = "";
                        if (fileInfo.Extension == ".rvt")
                        {
                            tmpName = System.IO.Path.GetFileNameWithoutExtension(fileInfo.Name.Remove(fileInfo.Name.LastIndexOf("."))) + ".";
                            if (fileInfo.Name is string fileInfoName && Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(fileInfoName, tmpName + "####.rvt", Microsoft.VisualBasic.CompareMethod.Binary))
                            {

                            }
                            else
                            {
                                tempFileInfoCollection.Add(new System.IO.FileInfo(fileInfo.FullName));
                            }
                        }
                        else
                        {
                            tempFileInfoCollection.Add(new System.IO.FileInfo(fileInfo.FullName));
                        }
                    }
                    LotExcludeFilesAndFolders.Clear();
                    foreach (System.IO.FileInfo tmpFileInfo in tempFileInfoCollection)
                    {
                        LotExcludeFilesAndFolders.Add(new System.IO.FileInfo(tmpFileInfo.FullName));
                    }
                    cbPostSolveBackupRVTFile.IsEnabled = true;
                }

                LotExcludeFilesAndFolders.OrderBy<System.IO.FileInfo, string>(x => x.Name).ToList();
            }
        }

        /// <summary>
        /// Each read builds a new RelayCommand around the two methods below, so no command state
        /// carries over between reads.
        /// </summary>
        public System.Windows.Input.ICommand AddPostLotExcludeFileCommand
        {
            get
            {
                return new RelayCommand(AddPostLotExcludeFileCommand_Execute, AddPostLotExcludeFileCommand_CanExecute);
            }
        }

        /// <summary>
        /// Adding is blocked only while cbPostSolveAll is checked; unchecked or an indeterminate
        /// null allows it.
        /// </summary>
        private bool AddPostLotExcludeFileCommand_CanExecute(object obj)
        {
            if (cbPostSolveAll.IsChecked is bool isChecked && isChecked)
                return false;
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Lets the user pick files and adds each pick that lies directly in the spec folder, is in
        /// neither list and is not a Revit backup. Lot duplicates, backups and outside files set
        /// flags reported once after the loop; post-lot duplicates are reported per file.
        /// </summary>
        private void AddPostLotExcludeFileCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(AddPostLotExcludeFileCommand_Execute)}");

            System.IO.FileInfo specFileInfo = new System.IO.FileInfo(lspecFile);

            // Starts in the spec folder and allows several picks. A cancelled dialog sets no flag,
            // so no message appears.
            System.Windows.Forms.OpenFileDialog openFileInfo = new System.Windows.Forms.OpenFileDialog();
            openFileInfo.InitialDirectory = specFileInfo.DirectoryName;
            openFileInfo.Multiselect = true;

            Int32 i = 0;
            Boolean isSelectedFileAlreadyAdded = false;
            Boolean isSelectedFileAlreadyRevitBackup = false;
            Boolean isNotCorrectProjFile = false;


            if (openFileInfo.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                for (i = 0; i < openFileInfo.FileNames.Length; i++)
                {
                    System.IO.FileInfo selectedFileInfo = new System.IO.FileInfo(openFileInfo.FileNames[i]);

                    var tempProjFilename = "";
                    var tempLotFilename = "";
                    var tempPostLotFilename = "";

                    // The folder test ignores case, while the list lookups below compare full
                    // paths with exact case.
                    if (selectedFileInfo.DirectoryName.ToLower() == specFileInfo.DirectoryName.ToLower())
                    {
                        // A pick already in the lot list is not added to the post-lot list; it
                        // only sets the shared already-added flag.
                        foreach (System.IO.FileInfo lotFileInfo in LotExcludeFilesAndFolders)
                        {
                            if (lotFileInfo.FullName == selectedFileInfo.FullName)
                            {
                                tempLotFilename = lotFileInfo.FullName;
                                break;
                            }
                        }
                        if (tempLotFilename != selectedFileInfo.FullName)
                        {
                            // A post-lot duplicate is reported at once, inside the loop, with one
                            // message per duplicate file.
                            foreach (System.IO.FileInfo postLotFileInfo in PostLotExcludeFilesAndFolders)
                            {
                                if (postLotFileInfo.FullName == selectedFileInfo.FullName)
                                {
                                    MessageBox.Show("This file '" + selectedFileInfo.Name + "' has already been added to the Cleanup list", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                                    tempPostLotFilename = postLotFileInfo.FullName;
                                    break;
                                }
                            }
                            // A name without a dot keeps the empty prefix, and the pattern
                            // "####.rvt" cannot match a dotless name, so such a file is never
                            // treated as a backup.
                            if (selectedFileInfo.Name.Contains("."))
                                tempProjFilename = System.IO.Path.GetFileNameWithoutExtension(selectedFileInfo.Name.Remove(selectedFileInfo.Name.LastIndexOf("."))) + ".";
                            // The duplicate test runs first, so a backup already in the post-lot
                            // list gets the duplicate message rather than the backup one.
                            if (tempPostLotFilename == selectedFileInfo.FullName)
                            {

                            }
                            else if (selectedFileInfo.Name is string selectedFileName && Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(selectedFileName, tempProjFilename + "####.rvt", Microsoft.VisualBasic.CompareMethod.Binary))
                                isSelectedFileAlreadyRevitBackup = true;
                            else
                            {
                                // Example: picking "House.rvt" adds it, while "House.0004.rvt"
                                // only sets isSelectedFileAlreadyRevitBackup and is left to the
                                // backup toggle.
                                PostLotExcludeFilesAndFolders.Add(new System.IO.FileInfo(selectedFileInfo.FullName));
                            }
                        }
                        else
                        {
                            isSelectedFileAlreadyAdded = true;
                        }
                        PostLotExcludeFilesAndFolders.OrderBy<System.IO.FileInfo, string>(x => x.Name).ToList();
                    }
                    else
                    {
                        isNotCorrectProjFile = true;
                    }

                }
            }
            // Summary messages appear after every pick is processed, in this fixed order, each at
            // most once.
            if (isSelectedFileAlreadyAdded)
                MessageBox.Show("The file(s) selected have already been added to the excluded list", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
            if (isSelectedFileAlreadyRevitBackup)
                MessageBox.Show("Revit backup files should be handled using the Revit Backup File(s) toggle", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
            if (isNotCorrectProjFile)
                MessageBox.Show("Project files must be in same directory as garberen.xml file.", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);

        }

        /// <summary>
        /// Each read builds a new RelayCommand around the folder methods below.
        /// </summary>
        public System.Windows.Input.ICommand AddPostLotExcludeFolderCommand
        {
            get
            {
                return new RelayCommand(AddPostLotExcludeFolderCommand_Execute, AddPostLotExcludeFolderCommand_CanExecute);
            }
        }

        /// <summary>
        /// Same rule as for files: blocked only while cbPostSolveAll is checked.
        /// </summary>
        private bool AddPostLotExcludeFolderCommand_CanExecute(object obj)
        {
            if (cbPostSolveAll.IsChecked is bool isChecked && isChecked)
                return false;
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Lets the user pick one folder and adds it to the post-lot list when it lies below the
        /// spec folder, is in neither list and does not carry one of the default folder names.
        /// </summary>
        private void AddPostLotExcludeFolderCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(AddPostLotExcludeFolderCommand_Execute)}");

            System.IO.FileInfo specFileInfo = new System.IO.FileInfo(lspecFile);

            // ShowNewFolderButton is off, so only an existing folder can be chosen; browsing
            // starts at the spec folder.
            System.Windows.Forms.FolderBrowserDialog folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            Boolean isSelectedFileAlreadyAdded = false;

            folderBrowserDialog1.ShowNewFolderButton = false;
            folderBrowserDialog1.SelectedPath = specFileInfo.DirectoryName;

            if (folderBrowserDialog1.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // Wrapped in FileInfo like every other entry, so DirectoryName gives the chosen
                // folder's parent, used in the name tests below.
                System.IO.FileInfo selectedFileInfo = new System.IO.FileInfo(folderBrowserDialog1.SelectedPath);

                var tempLotFilename = "";
                var tempPostLotFilename = "";

                // The chosen path must lie inside the project folder, ignoring case, and must
                // not be the project folder itself.
                if (folderBrowserDialog1.SelectedPath.ToLower().StartsWith(specFileInfo.DirectoryName.ToLower().TrimEnd('\\') + "\\") && folderBrowserDialog1.SelectedPath.ToLower() != specFileInfo.DirectoryName.ToLower())
                {
                    // Lot entries are compared by exact full path; a match sends the pick to the
                    // already-added flag.
                    foreach (System.IO.FileInfo lotFileInfo in LotExcludeFilesAndFolders)
                    {
                        if (lotFileInfo.FullName == selectedFileInfo.FullName)
                        {
                            tempLotFilename = lotFileInfo.FullName;
                            break;
                        }
                    }
                    if (tempLotFilename != selectedFileInfo.FullName)
                    {
                        // A post-lot duplicate gets its own message right away and is not added.
                        foreach (System.IO.FileInfo postLotFileInfo in PostLotExcludeFilesAndFolders)
                        {
                            if (postLotFileInfo.FullName == selectedFileInfo.FullName)
                            {
                                MessageBox.Show("This file '" + selectedFileInfo.Name + "' has already been added to the Cleanup list", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                                tempPostLotFilename = postLotFileInfo.FullName;
                                break;
                            }
                        }
                        // The default-name tests compare the chosen path with its own parent plus
                        // a name, so they reject a folder called backup, SOLVED SETS, SOLVED
                        // SETS(Connect) or the QC category name at any depth below the spec
                        // folder, with exact case.
                        if (tempPostLotFilename == selectedFileInfo.FullName)
                        {

                        }
                        else if (folderBrowserDialog1.SelectedPath == selectedFileInfo.DirectoryName + "\\backup")
                            MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                        else if (folderBrowserDialog1.SelectedPath == selectedFileInfo.DirectoryName + "\\SOLVED SETS")
                            MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                        else if (folderBrowserDialog1.SelectedPath == selectedFileInfo.DirectoryName + "\\SOLVED SETS(Connect)")
                            MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                        else if (folderBrowserDialog1.SelectedPath == selectedFileInfo.DirectoryName + "\\" + GarbeRenDefaults.OptionSetsQCCategory)
                            MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                        else
                        {
                            // Only a folder that passed every test above reaches the list.
                            PostLotExcludeFilesAndFolders.Add(new System.IO.FileInfo(selectedFileInfo.FullName));
                        }
                    }
                    else
                    {
                        // Reported after the dialog closes, with the same wording as for files.
                        isSelectedFileAlreadyAdded = true;
                    }
                    PostLotExcludeFilesAndFolders.OrderBy<System.IO.FileInfo, string>(x => x.Name).ToList();
                }
                else
                {
                    // Shown both for the spec folder itself and for any folder outside it.
                    MessageBox.Show("Project folder must be in same directory as garberen.xml file.", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                }
            }
            if (isSelectedFileAlreadyAdded)
                MessageBox.Show("The file(s) selected have already been added to the excluded list", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
        }

        /// <summary>
        /// Each read builds a new RelayCommand around the remove handlers.
        /// </summary>
        public System.Windows.Input.ICommand RemovePostLotExcludeFilesAndFoldersCommand
        {
            get
            {
                return new RelayCommand(RemovePostLotExcludeFilesAndFoldersCommand_Execute, RemovePostLotExcludeFilesAndFoldersCommand_CanExecute);
            }
        }

        /// <summary>
        /// Removal needs an item selected in lbPostLotExcludeFilesAndFolders and cbPostSolveAll not
        /// checked.
        /// </summary>
        private bool RemovePostLotExcludeFilesAndFoldersCommand_CanExecute(object obj)
        {
            if ((cbPostSolveAll.IsChecked is bool isChecked && isChecked) || lbPostLotExcludeFilesAndFolders.SelectedItem is null)
                return false;
            else
            {
                return true;
            }
        }
    }
}
