/*
 * Maintains the settings window's two exclusion lists, LotExcludeFilesAndFolders and
 * PostLotExcludeFilesAndFolders, as FileInfo entries for files and folders in the directory that
 * holds lspecFile. The Check methods rebuild a list from what is really in that directory when a
 * checkbox state changes. Each one replaces a list's contents by clearing it and adding fresh
 * FileInfo objects, which keeps the same ObservableCollection instance and raises its change
 * notifications. Revit backup files are recognised by the name pattern name.####.rvt, where each #
 * is one digit. The lot and post backup toggles each disable the other's checkbox while they are
 * on. The RelayCommand properties add picked files or folders to the post list after checking
 * location and duplicates, and they are disabled while cbPostSolveAll is checked.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;
using GarbeRen.Common;
using GarbeRen.Revit.Helpers;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using MessageBox = System.Windows.MessageBox;

namespace GarbeRen.Revit.Views
{
    public partial class Settings : System.Windows.Window, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    {
        /// <summary>
        /// First trims LotExcludeFilesAndFolders to entries that exist by name in the project
        /// directory, re-pointing each to its full path there. Then, with Select All on, it fills
        /// PostLotExcludeFilesAndFolders with every file and folder in that directory that is
        /// neither in the lot list nor a default output folder. With Select All off it leaves the
        /// post list untouched and may only re-enable the post backup checkbox.
        /// </summary>
        private void CheckSelectedPostLotJobChecked()
        {
            GarbeRen.Revit.Helpers.Logger.LogDebug(string.Format("{0}.{1}", "Settings", "CheckSelectedPostLotJobChecked"));
            FileInfo lspecInfo = new FileInfo(this.lspecFile);
            string anEnum = "";
            string anEnum2 = "";

            // Collects the surviving lot entries, so the lot list is replaced only after both
            // scans finish and the scans never read a list they are changing.
            ObservableCollection<FileInfo> lotExcludeFilesAndFoldersForProject = new ObservableCollection<FileInfo>();

            if (this.LotExcludeFilesAndFolders != null)
            {
                // Each file in the project directory is tested against each lot entry by name
                // only, so an entry whose file lives elsewhere maps to the same-named file here.
                foreach (FileInfo fileInfo2 in lspecInfo.Directory.GetFiles())
                {
                    foreach (FileInfo fileInfo3 in this.LotExcludeFilesAndFolders)
                    {
                        string anEnum6 = "";
                        if (fileInfo3.Extension == ".rvt")
                        {
                            // For Model.rvt this gives Model. (the last extension is dropped, then
                            // any further one), and for Model.0003.rvt it also gives Model. So any
                            // .rvt entry pulls in every numbered backup of that model found in the
                            // folder. The .rvt check guarantees a dot, so Remove never gets -1.
                            anEnum6 = Path.GetFileNameWithoutExtension(fileInfo3.Name.Remove(fileInfo3.Name.LastIndexOf("."))) + ".";
                            // LikeString treats each # as one digit, so Model.####.rvt matches
                            // Model.0001.rvt but not Model.rvt or Model.1.rvt. Binary compare is
                            // case-sensitive.
                            if (LikeOperator.LikeString(fileInfo2.Name, anEnum6 + "####.rvt", CompareMethod.Binary))
                            {
                                lotExcludeFilesAndFoldersForProject.Add(new FileInfo(fileInfo2.FullName));
                                // Stops checking further entries for this file once a backup match
                                // is found.
                                break;
                            }
                            else if (fileInfo2.Name == fileInfo3.Name)
                            {
                                lotExcludeFilesAndFoldersForProject.Add(new FileInfo(fileInfo2.FullName));
                            }
                        }
                        else
                        {
                            // Non-Revit entries survive only on an exact, case-sensitive name
                            // match.
                            if (fileInfo2.Name == fileInfo3.Name)
                            {
                                lotExcludeFilesAndFoldersForProject.Add(new FileInfo(fileInfo2.FullName));
                            }
                        }
                    }
                }
                // Folders are matched to entries by name in the same way, and a kept folder is
                // stored as a FileInfo over the folder path.
                foreach (DirectoryInfo directoryInfo2 in lspecInfo.Directory.GetDirectories())
                {
                    foreach (FileInfo fileInfo in this.LotExcludeFilesAndFolders)
                    {
                        if (directoryInfo2.Name == fileInfo.Name)
                        {
                            lotExcludeFilesAndFoldersForProject.Add(new FileInfo(directoryInfo2.FullName));
                        }
                    }
                }
                // Any entry with no same-named file or folder in the directory is dropped at this
                // point.
                this.LotExcludeFilesAndFolders.Clear();
                foreach (FileInfo fileInfo in lotExcludeFilesAndFoldersForProject)
                {
                    this.LotExcludeFilesAndFolders.Add(new FileInfo(fileInfo.FullName));
                }
            }
            // Select All rebuilds the post list from scratch out of the directory listing.
            if (this.CleanUpSettings.IsSelectAllSelected)
            {
                if (this.LotExcludeFilesAndFolders != null)
                {
                    // The post list is emptied only when the lot list exists. When the lot list is
                    // null, the post list keeps its old contents but the checkbox below is still
                    // disabled.
                    this.PostLotExcludeFilesAndFolders.Clear();
                    foreach (FileInfo fileInfo2 in lspecInfo.Directory.GetFiles())
                    {
                        foreach (FileInfo fileInfo in this.LotExcludeFilesAndFolders)
                        {
                            if (fileInfo.FullName == fileInfo2.FullName)
                            {
                                anEnum = fileInfo.FullName;
                                break;
                            }
                        }
                        // anEnum is not reset for each file, but it only ever holds the path of an
                        // earlier file, which cannot equal this file's FullName. So the test still
                        // means the file is not in the lot list.
                        if (anEnum != fileInfo2.FullName)
                        {
                            this.PostLotExcludeFilesAndFolders.Add(new FileInfo(fileInfo2.FullName));
                        }
                    }
                    foreach (DirectoryInfo directoryInfo2 in lspecInfo.Directory.GetDirectories())
                    {
                        foreach (FileInfo fileInfo in this.LotExcludeFilesAndFolders)
                        {
                            if (fileInfo.FullName == directoryInfo2.FullName)
                            {
                                anEnum2 = fileInfo.FullName;
                                break;
                            }
                        }
                        // Skips folders already in the lot list and the default output folders
                        // SOLVED, backup, SOLVED SETS, SOLVED SETS(Connect) and the one named by
                        // GarbeRenDefaults.OptionSetsQCCategory. Each is compared as a full path,
                        // case-sensitively.
                        if (anEnum2 == directoryInfo2.FullName)
                        {
                        }
                        else if (directoryInfo2.FullName == lspecInfo.DirectoryName + "\\SOLVED")
                        {
                        }
                        else if (directoryInfo2.FullName == lspecInfo.DirectoryName + "\\backup")
                        {
                        }
                        else if (directoryInfo2.FullName == lspecInfo.DirectoryName + "\\SOLVED SETS")
                        {
                        }
                        else if (directoryInfo2.FullName == lspecInfo.DirectoryName + "\\SOLVED SETS(Connect)")
                        {
                        }
                        else if (directoryInfo2.FullName == lspecInfo.DirectoryName + "\\" + GarbeRenDefaults.OptionSetsQCCategory)
                        {
                        }
                        else
                        {
                            this.PostLotExcludeFilesAndFolders.Add(new FileInfo(directoryInfo2.FullName));
                        }
                    }
                }
                // With Select All on, the post backup toggle is locked.
                this.cbPostSolveBackupRVTFile.IsEnabled = false;
            }
            else
            {
                bool? isChecked = this.cbSolveBackupRVTFile.IsChecked;
                // Negates a nullable bool: true becomes false, false becomes true, and an
                // indeterminate null stays null, which GetValueOrDefault treats as false. So the
                // post backup toggle is re-enabled only when the lot backup box is definitely
                // unchecked.
                bool? flag = !isChecked.HasValue ? (bool?)null : new bool?(!isChecked.GetValueOrDefault());
                if (flag.GetValueOrDefault())
                {
                    this.cbPostSolveBackupRVTFile.IsEnabled = true;
                }
            }
            if (this.PostLotExcludeFilesAndFolders != null)
            {
                List<FileInfo> list = this.PostLotExcludeFilesAndFolders.OrderBy(x => x.Name).ToList();
            }
        }


        /// <summary>
        /// Applies the post backup toggle to PostLotExcludeFilesAndFolders. When the toggle is on,
        /// the list becomes every numbered backup in the project directory followed by the existing
        /// non-backup entries. When it is off, every backup entry is removed. Nothing happens if
        /// the list is null.
        /// </summary>
        private void CheckPostLotBackupRVTFileChecked()
        {
            GarbeRen.Revit.Helpers.Logger.LogDebug(string.Format("{0}.{1}", "Settings", "CheckPostLotBackupRVTFileChecked"));
            ObservableCollection<FileInfo> tmpPostLotExcludeFilesAndFolders = new ObservableCollection<FileInfo>();
            ObservableCollection<FileInfo> tmpList = new ObservableCollection<FileInfo>();
            FileInfo lspecInfo = new FileInfo(this.lspecFile);
            string anEnum = "";

            if (this.PostLotExcludeFilesAndFolders != null)
            {
                if (this.CleanUpSettings.IsPostBackupRevitFilesSelected)
                {
                    tmpPostLotExcludeFilesAndFolders.Clear();

                    // Only lowercase .rvt files are considered. For Model.0002.rvt the prefix is
                    // Model. and the name fits Model.####.rvt, while Model.rvt does not fit.
                    foreach (FileInfo fileInfo2 in lspecInfo.Directory.GetFiles())
                    {
                        anEnum = "";
                        if (fileInfo2.Extension == ".rvt")
                        {
                            anEnum = Path.GetFileNameWithoutExtension(fileInfo2.Name.Remove(fileInfo2.Name.LastIndexOf("."))) + ".";
                            if (LikeOperator.LikeString(fileInfo2.Name, anEnum + "####.rvt", CompareMethod.Binary)) tmpPostLotExcludeFilesAndFolders.Add(new FileInfo(fileInfo2.FullName));
                        }
                    }

                    // Existing backup entries are skipped so they are not listed twice beside the
                    // fresh scan. Other entries keep their order after the backups.
                    foreach (FileInfo fileInfo in this.PostLotExcludeFilesAndFolders)
                    {
                        anEnum = "";
                        if (fileInfo.Extension == ".rvt")
                        {
                            anEnum = Path.GetFileNameWithoutExtension(fileInfo.Name.Remove(fileInfo.Name.LastIndexOf("."))) + ".";
                            if (LikeOperator.LikeString(fileInfo.Name, anEnum + "####.rvt", CompareMethod.Binary))
                            {
                                continue;
                            }
                        }
                        tmpPostLotExcludeFilesAndFolders.Add(new FileInfo(fileInfo.FullName));
                    }

                    this.PostLotExcludeFilesAndFolders.Clear();
                    foreach (FileInfo fileInfo in tmpPostLotExcludeFilesAndFolders)
                    {
                        this.PostLotExcludeFilesAndFolders.Add(new FileInfo(fileInfo.FullName));
                    }
                    // The lot backup box stays disabled while post backups are in the post list,
                    // and the else branch re-enables it.
                    this.cbSolveBackupRVTFile.IsEnabled = false;
                }
                else
                {
                    // Keeps non-.rvt entries and any .rvt entry that is not a numbered backup; for
                    // example, Model.rvt stays and Model.0004.rvt goes.
                    foreach (FileInfo fileInfo in this.PostLotExcludeFilesAndFolders)
                    {
                        anEnum = "";
                        if (fileInfo.Extension == ".rvt")
                        {
                            anEnum = Path.GetFileNameWithoutExtension(fileInfo.Name.Remove(fileInfo.Name.LastIndexOf("."))) + ".";
                            if (!LikeOperator.LikeString(fileInfo.Name, anEnum + "####.rvt", CompareMethod.Binary))
                            {
                                tmpList.Add(new FileInfo(fileInfo.FullName));
                            }
                        }
                        else
                        {
                            tmpList.Add(new FileInfo(fileInfo.FullName));
                        }
                    }
                    this.PostLotExcludeFilesAndFolders.Clear();
                    foreach (FileInfo fileInfo in tmpList)
                    {
                        this.PostLotExcludeFilesAndFolders.Add(new FileInfo(fileInfo.FullName));
                    }
                    this.cbSolveBackupRVTFile.IsEnabled = true;
                }
                List<FileInfo> list = this.PostLotExcludeFilesAndFolders.OrderBy(x => x.Name).ToList();
            }
        }


        /// <summary>
        /// Works the same way as CheckPostLotBackupRVTFileChecked, but on
        /// LotExcludeFilesAndFolders. It is driven by IsBackupRevitFilesSelected and toggles
        /// cbPostSolveBackupRVTFile instead of cbSolveBackupRVTFile. Nothing happens if the lot
        /// list is null.
        /// </summary>
        private void CheckLotBackupRVTFileChecked()
        {
            GarbeRen.Revit.Helpers.Logger.LogDebug(string.Format("{0}.{1}", "Settings", "CheckLotBackupRVTFileChecked"));
            ObservableCollection<FileInfo> tmpLotExcludeFilesAndFoldersAll = new ObservableCollection<FileInfo>();
            ObservableCollection<FileInfo> tmpList = new ObservableCollection<FileInfo>();
            FileInfo lspecInfo = new FileInfo(this.lspecFile);
            string anEnum = "";

            if (this.LotExcludeFilesAndFolders != null)
            {
                if (this.CleanUpSettings.IsBackupRevitFilesSelected)
                {
                    tmpLotExcludeFilesAndFoldersAll.Clear();
                    // Numbered backups found in the project directory come first, then the
                    // previous non-backup entries.
                    foreach (FileInfo fileInfo2 in lspecInfo.Directory.GetFiles())
                    {
                        anEnum = "";
                        if (fileInfo2.Extension == ".rvt")
                        {
                            anEnum = Path.GetFileNameWithoutExtension(fileInfo2.Name.Remove(fileInfo2.Name.LastIndexOf("."))) + ".";
                            if (LikeOperator.LikeString(fileInfo2.Name, anEnum + "####.rvt", CompareMethod.Binary)) tmpLotExcludeFilesAndFoldersAll.Add(new FileInfo(fileInfo2.FullName));
                        }
                    }

                    foreach (FileInfo fileInfo in this.LotExcludeFilesAndFolders)
                    {
                        anEnum = "";
                        if (fileInfo.Extension == ".rvt")
                        {
                            anEnum = Path.GetFileNameWithoutExtension(fileInfo.Name.Remove(fileInfo.Name.LastIndexOf("."))) + ".";
                            if (LikeOperator.LikeString(fileInfo.Name, anEnum + "####.rvt", CompareMethod.Binary))
                            {
                                continue;
                            }
                        }
                        tmpLotExcludeFilesAndFoldersAll.Add(new FileInfo(fileInfo.FullName));
                    }

                    this.LotExcludeFilesAndFolders.Clear();
                    foreach (FileInfo fileInfo in tmpLotExcludeFilesAndFoldersAll)
                    {
                        this.LotExcludeFilesAndFolders.Add(new FileInfo(fileInfo.FullName));
                    }

                    // Locks the post backup toggle while the lot list holds the backups, and the
                    // else branch unlocks it.
                    this.cbPostSolveBackupRVTFile.IsEnabled = false;
                }
                else
                {
                    // Removes numbered backups only, so ordinary .rvt files, other files and
                    // folders stay.
                    foreach (FileInfo fileInfo in this.LotExcludeFilesAndFolders)
                    {
                        anEnum = "";
                        if (fileInfo.Extension == ".rvt")
                        {
                            anEnum = Path.GetFileNameWithoutExtension(fileInfo.Name.Remove(fileInfo.Name.LastIndexOf("."))) + ".";
                            if (!LikeOperator.LikeString(fileInfo.Name, anEnum + "####.rvt", CompareMethod.Binary))
                            {
                                tmpList.Add(new FileInfo(fileInfo.FullName));
                            }
                        }
                        else
                        {
                            tmpList.Add(new FileInfo(fileInfo.FullName));
                        }
                    }
                    this.LotExcludeFilesAndFolders.Clear();
                    foreach (FileInfo fileInfo in tmpList)
                    {
                        this.LotExcludeFilesAndFolders.Add(new FileInfo(fileInfo.FullName));
                    }
                    this.cbPostSolveBackupRVTFile.IsEnabled = true;
                }
                List<FileInfo> list = this.LotExcludeFilesAndFolders.OrderBy(x => x.Name).ToList();
            }
        }



        /// <summary>
        /// Each read builds a new RelayCommand around the two handlers below. The handlers read the
        /// window's controls when they run, so the command holds no state of its own.
        /// </summary>
        public ICommand AddPostLotExcludeFileCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(AddPostLotExcludeFileCommand_Execute), new Predicate<object>(AddPostLotExcludeFileCommand_CanExecute));
            }
        }

        /// <summary>
        /// The add button is disabled while cbPostSolveAll is checked, and an indeterminate state
        /// counts as unchecked.
        /// </summary>
        private bool AddPostLotExcludeFileCommand_CanExecute(object obj)
        {
            if (this.cbPostSolveAll.IsChecked.GetValueOrDefault()) return false;
            return true;
        }

        /// <summary>
        /// Lets the user pick files to add to the post list. Each picked file must be in the
        /// project directory, not in the lot list, not already in the post list and not a numbered
        /// backup. Lot-list hits, backups and wrong locations are gathered in flags and reported
        /// once each after the loop, while a post-list duplicate gets its own message for each
        /// file.
        /// </summary>
        private void AddPostLotExcludeFileCommand_Execute(object obj)
        {
            GarbeRen.Revit.Helpers.Logger.LogDebug(string.Format("{0}.{1}", "Settings", "AddPostLotExcludeFileCommand_Execute"));
            FileInfo fileInfo = new FileInfo(this.lspecFile);
            // Opens in the project directory and allows several files; cancelling skips the loop
            // and shows no messages.
            OpenFileDialog dialog = new OpenFileDialog
            {
                InitialDirectory = fileInfo.DirectoryName,
                Multiselect = true
            };
            int i = 0;
            bool flag = false;
            bool flag2 = false;
            bool flag3 = false;
            string anEnum = "";
            string anEnum2 = "";
            if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                while (i < dialog.FileNames.Length)
                {
                    FileInfo fileInfo2 = new FileInfo(dialog.FileNames[i]);
                    anEnum = "";
                    // The directory test ignores case, so C:\Proj and c:\proj count as the same. A
                    // file in a subfolder fails this test and sets flag3.
                    if (fileInfo2.DirectoryName.ToLower() == fileInfo.DirectoryName.ToLower())
                    {
                        foreach (FileInfo fileInfo3 in this.LotExcludeFilesAndFolders)
                        {
                            if (fileInfo3.FullName == fileInfo2.FullName)
                            {
                                anEnum = fileInfo3.FullName;
                                break;
                            }
                        }
                        // Lot-list membership is an exact, case-sensitive full-path match. A file
                        // in the lot list sets flag; any other file goes on to the post-list
                        // check.
                        if (anEnum != fileInfo2.FullName)
                        {
                            foreach (FileInfo fileInfo3 in this.PostLotExcludeFilesAndFolders)
                            {
                                if (fileInfo3.FullName == fileInfo2.FullName)
                                {
                                    MessageBox.Show("This file '" + fileInfo2.Name + "' has already been added to the Cleanup list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
                                    anEnum = fileInfo3.FullName;
                                    break;
                                }
                            }
                            // Guards against a name with no dot. In that case the prefix is empty,
                            // and the pattern ####.rvt cannot match a name with no extension.
                            int dotIndex = fileInfo2.Name.LastIndexOf(".");
                            anEnum2 = dotIndex < 0 ? "" : Path.GetFileNameWithoutExtension(fileInfo2.Name.Remove(dotIndex)) + ".";
                            // Order matters here: a duplicate is ignored before the backup test,
                            // and a numbered backup sets flag2 instead of being added, so the
                            // message after the loop points to the backup toggle.
                            if (anEnum == fileInfo2.FullName)
                            {
                            }
                            else if (LikeOperator.LikeString(fileInfo2.Name, anEnum2 + "####.rvt", CompareMethod.Binary))
                            {
                                flag2 = true;
                            }
                            else
                            {
                                this.PostLotExcludeFilesAndFolders.Add(new FileInfo(fileInfo2.FullName));
                            }
                        }
                        else
                        {
                            flag = true;
                        }
                        List<FileInfo> list = this.PostLotExcludeFilesAndFolders.OrderBy(x => x.Name).ToList();
                    }
                    else
                    {
                        flag3 = true;
                    }
                    i += 1;
                }
            }
            // Each summary message appears at most once, however many files hit it.
            if (flag) MessageBox.Show("The file(s) selected have already been added to the excluded list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
            if (flag2) MessageBox.Show("Revit backup files should be handled using the Revit Backup File(s) toggle", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
            if (flag3) MessageBox.Show("Project files must be in same directory as garberen.xml file.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
        }






        /// <summary>
        /// Built anew on each read, like AddPostLotExcludeFileCommand, and disabled under the same
        /// cbPostSolveAll rule.
        /// </summary>
        public ICommand AddPostLotExcludeFolderCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(AddPostLotExcludeFolderCommand_Execute), new Predicate<object>(AddPostLotExcludeFolderCommand_CanExecute));
            }
        }

        private bool AddPostLotExcludeFolderCommand_CanExecute(object obj)
        {
            if (this.cbPostSolveAll.IsChecked.GetValueOrDefault()) return false;
            return true;
        }

        /// <summary>
        /// Lets the user pick one folder inside the project directory and adds it to the post list.
        /// A folder already in either list is not added, and a default output folder gets a message
        /// instead of being added.
        /// </summary>
        private void AddPostLotExcludeFolderCommand_Execute(object obj)
        {
            GarbeRen.Revit.Helpers.Logger.LogDebug(string.Format("{0}.{1}", "Settings", "AddPostLotExcludeFolderCommand_Execute"));
            FileInfo fileInfo = new FileInfo(this.lspecFile);
            FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog();
            bool flag = false;
            // The browser starts at the project directory and offers no new-folder button.
            folderBrowserDialog.ShowNewFolderButton = false;
            folderBrowserDialog.SelectedPath = fileInfo.DirectoryName;
            if (folderBrowserDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // A FileInfo holds the folder path so it fits in the same list as files, and its
                // DirectoryName is the folder's parent.
                FileInfo fileInfo2 = new FileInfo(folderBrowserDialog.SelectedPath);
                string anEnum = "";
                // The comparison ignores case, and the selected path must lie inside the project
                // folder. A nested folder at any depth passes this check, while
                // choosing the project folder itself does not.
                if (folderBrowserDialog.SelectedPath.ToLower().StartsWith(fileInfo.DirectoryName.ToLower().TrimEnd('\\') + "\\") && folderBrowserDialog.SelectedPath.ToLower() != fileInfo.DirectoryName.ToLower())
                {
                    // Lot-list membership is an exact, case-sensitive full-path match, and a hit
                    // sets flag for the message at the end.
                    foreach (FileInfo fileInfo3 in this.LotExcludeFilesAndFolders)
                    {
                        if (fileInfo3.FullName == fileInfo2.FullName)
                        {
                            anEnum = fileInfo3.FullName;
                            break;
                        }
                    }
                    if (anEnum != fileInfo2.FullName)
                    {
                        foreach (FileInfo fileInfo3 in this.PostLotExcludeFilesAndFolders)
                        {
                            if (fileInfo3.FullName == fileInfo2.FullName)
                            {
                                MessageBox.Show("This file '" + fileInfo2.Name + "' has already been added to the Cleanup list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
                                anEnum = fileInfo3.FullName;
                                break;
                            }
                        }
                        // The default-folder tests compare the selected path with its own parent
                        // plus a fixed name. So a folder named backup, SOLVED SETS, SOLVED
                        // SETS(Connect) or the GarbeRenDefaults.OptionSetsQCCategory name is
                        // refused at any depth, case-sensitively; for example, C:\P\sub\backup is
                        // refused.
                        if (anEnum == fileInfo2.FullName)
                        {
                        }
                        else if (folderBrowserDialog.SelectedPath == fileInfo2.DirectoryName + "\\backup") MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
                        else if (folderBrowserDialog.SelectedPath == fileInfo2.DirectoryName + "\\SOLVED SETS") MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
                        else if (folderBrowserDialog.SelectedPath == fileInfo2.DirectoryName + "\\SOLVED SETS(Connect)") MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
                        else if (folderBrowserDialog.SelectedPath == fileInfo2.DirectoryName + "\\" + GarbeRenDefaults.OptionSetsQCCategory) MessageBox.Show("This folder excluded by default and will already be deleted", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
                        else
                        {
                            this.PostLotExcludeFilesAndFolders.Add(new FileInfo(fileInfo2.FullName));
                        }
                    }
                    else
                    {
                        flag = true;
                    }
                    List<FileInfo> list = this.PostLotExcludeFilesAndFolders.OrderBy(x => x.Name).ToList();
                }
                else
                {
                    // Shown for the project folder itself and for any folder outside it.
                    MessageBox.Show("Project folder must be in same directory as garberen.xml file.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
                }
            }
            // Shown once, after the dialog, for a folder that is already in the lot list.
            if (flag) MessageBox.Show("The file(s) selected have already been added to the excluded list", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
        }






        /// <summary>
        /// Built anew on each read, like the add commands.
        /// </summary>
        public ICommand RemovePostLotExcludeFilesAndFoldersCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(RemovePostLotExcludeFilesAndFoldersCommand_Execute), new Predicate<object>(RemovePostLotExcludeFilesAndFoldersCommand_CanExecute));
            }
        }

        /// <summary>
        /// Removal is allowed only while cbPostSolveAll is unchecked and an entry is selected in
        /// lbPostLotExcludeFilesAndFolders.
        /// </summary>
        private bool RemovePostLotExcludeFilesAndFoldersCommand_CanExecute(object obj)
        {
            if (this.cbPostSolveAll.IsChecked.GetValueOrDefault() || this.lbPostLotExcludeFilesAndFolders.SelectedItem == null) return false;
            return true;
        }




    }
}
