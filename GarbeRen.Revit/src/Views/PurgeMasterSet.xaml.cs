/*
 * Shows a Revit document's solved option set views, and solved-set files on disk, as checkable
 * trees, then deletes whatever the user has checked. The constructor loads both collections
 * through MasterSetTools and binds the window to itself. The click handlers push check and expand
 * state down into the view and folder models. The purge command is enabled while anything is
 * checked. Running it asks for confirmation, deletes views in one Revit transaction, deletes files
 * and their .xml companions, removes empty folders, and finally rebuilds both collections from
 * scratch. The doc field and the two include flags drive every reload.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Helpers;

namespace GarbeRen.Revit.Views
{
    public partial class PurgeMasterSet : Window
    {
        /// <summary>
        /// Revit document given to the constructor; used for the view-deleting transaction and
        /// passed to every MasterSetTools load or cleanup call.
        /// </summary>
        private Document doc;

        // SET UP NOTIFYING DEPENDENCY PROPERTIES

        public static readonly DependencyProperty SolvedSetViewsProperty = DependencyProperty.Register(
                  "SolvedSetViews", typeof(ObservableCollection<SolvedOptionSet>), typeof(PurgeMasterSet));
        /// <summary>
        /// Registered as a dependency property so that assigning a whole new collection, as the
        /// constructor and purge do, refreshes the bound tree without extra notification code.
        /// </summary>
        public ObservableCollection<SolvedOptionSet> SolvedSetViews
        {
            get
            {
                return (ObservableCollection<SolvedOptionSet>)GetValue(SolvedSetViewsProperty);
            }
            set
            {
                SetValue(SolvedSetViewsProperty, value);
            }
        }

        public static readonly DependencyProperty SolvedSetFoldersProperty = DependencyProperty.Register(
             "SolvedSetFolders", typeof(ObservableCollection<FolderModel>), typeof(PurgeMasterSet));

        /// <summary>
        /// Rebuilt wholesale by the constructor, by FileFilter_Click and after a purge; each
        /// rebuild drops any selection or expansion the user had set.
        /// </summary>
        public ObservableCollection<FolderModel> SolvedSetFolders
        {
            get
            {
                return (ObservableCollection<FolderModel>)GetValue(SolvedSetFoldersProperty);
            }
            set
            {
                SetValue(SolvedSetFoldersProperty, value);
            }
        }

        public static readonly DependencyProperty IncludeDWGProperty = DependencyProperty.Register(
           "IncludeDWG", typeof(bool), typeof(PurgeMasterSet));

        /// <summary>
        /// Registered without default metadata, so it reads false until the constructor sets it.
        /// Changing it does not reload the folders by itself; FileFilter_Click does that.
        /// </summary>
        public bool IncludeDWG
        {
            get
            {
                return Convert.ToBoolean(GetValue(IncludeDWGProperty));
            }
            set
            {
                SetValue(IncludeDWGProperty, value);
            }
        }

        public static readonly DependencyProperty IncludeRVTProperty = DependencyProperty.Register(
            "IncludeRVT", typeof(bool), typeof(PurgeMasterSet));

        /// <summary>
        /// Passed with IncludeDWG to GetSolvedSetFolders as a file-type filter; the constructor
        /// starts it as false.
        /// </summary>
        public bool IncludeRVT
        {
            get
            {
                return Convert.ToBoolean(GetValue(IncludeRVTProperty));
            }
            set
            {
                SetValue(IncludeRVTProperty, value);
            }
        }

        /// <summary>
        /// Checks views and files together; CheckNone_Click is the same with false.
        /// </summary>
        private void CheckAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            CheckAllViews(true);
            CheckAllFiles(true);
        }

        private void CheckNone_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            CheckAllViews(false);
            CheckAllFiles(false);
        }

        private void CheckAllViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            CheckAllViews(true);
        }

        private void UnCheckAllViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            CheckAllViews(false);
        }

        private void CheckAllFiles_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            CheckAllFiles(true);
        }

        private void UnCheckAllFiles_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            CheckAllFiles(false);
        }

        /// <summary>
        /// Each SolvedOptionSet handles cascading the state through its own groups and views.
        /// </summary>
        private void CheckAllViews(bool chk)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            foreach (SolvedOptionSet slsViewModel in SolvedSetViews)
            {
                slsViewModel.CheckAll(chk);
            }
        }

        /// <summary>
        /// Sets the folder's own flag as well as its files, so the folder check box matches its
        /// contents.
        /// </summary>
        private void CheckAllFiles(bool chk)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            foreach (FolderModel slsFolderModel in SolvedSetFolders)
            {
                slsFolderModel.IsSelected = chk;
                slsFolderModel.SelAllFiles(chk);
            }
        }

        private void ExpandAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            ExpandAllViews(true);
            ExpandAllFiles(true);
        }

        private void CollapseAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            ExpandAllViews(false);
            ExpandAllFiles(false);
        }

        private void ExpandAllViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            ExpandAllViews(true);
        }

        private void CollapseAllViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            ExpandAllViews(false);
        }

        private void ExpandAllFiles_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            ExpandAllFiles(true);
        }

        private void CollapseAllFiles_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            ExpandAllFiles(false);
        }

        private void ExpandAllViews(bool exp)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            foreach (SolvedOptionSet slsMasterViewModel in SolvedSetViews)
            {
                slsMasterViewModel.ExpandAll(exp);
            }
        }

        /// <summary>
        /// Sets each folder's own expansion before asking it to expand or collapse its files.
        /// </summary>
        private void ExpandAllFiles(bool exp)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            foreach (FolderModel slsFolderModel in SolvedSetFolders)
            {
                slsFolderModel.IsExpanded = exp;
                slsFolderModel.ExpandAllFiles(exp);
            }
        }

        /// <summary>
        /// Assumes the sender is a CheckBox whose DataContext is a SolvedOptionSet. It reads the
        /// model's IsChecked, so it relies on the binding having already written the toggled value;
        /// WPF toggles IsChecked before raising Click.
        /// </summary>
        private void CheckSolvedSet_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            System.Windows.Controls.CheckBox cbx = (System.Windows.Controls.CheckBox)sender;
            SolvedOptionSet slsOptionSetModel = (SolvedOptionSet)cbx.DataContext;
            slsOptionSetModel.CheckAll(slsOptionSetModel.IsChecked);
        }

        private void ViewGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            System.Windows.Controls.CheckBox cbx = (System.Windows.Controls.CheckBox)sender;
            ViewGroup slsViewGroup = (ViewGroup)cbx.DataContext;
            // IsChecked is nullable here, and .Value needs the group to hold true or false at this
            // point.
            slsViewGroup.CheckAllViews(slsViewGroup.IsChecked.Value, false);
        }

        private void FolderModel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            System.Windows.Controls.CheckBox cbx = (System.Windows.Controls.CheckBox)sender;
            FolderModel folder = (FolderModel)cbx.DataContext;
            // Pushes the folder's new selection to all its files, matching what CheckAllFiles does
            // for every folder.
            folder.SelAllFiles(folder.IsSelected);
        }

        private void Close_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            this.Close();
        }

        /// <summary>
        /// A new RelayCommand is built on each read. Execute ignores the command parameter;
        /// CanExecute receives it but does not use it.
        /// </summary>
        public System.Windows.Input.ICommand PurgeCommand
        {
            get
            {
                return new RelayCommand((object obj) => PurgeCommand_Execute(),
                                        (object obj) => PurgeCommand_CanExecute(obj));
            }
        }

        /// <summary>
        /// Returns true at the first checked view or selected file. It returns false when nothing
        /// is selected, including when both collections are empty.
        /// </summary>
        private bool PurgeCommand_CanExecute(object obj)
        {
            foreach (SolvedOptionSet slsOptionSetModel in SolvedSetViews)
            {
                foreach (ViewGroup slsViewGroup in slsOptionSetModel.ViewGroups)
                {
                    foreach (ViewModel slsViewModel in slsViewGroup.Views)
                    {
                        if (slsViewModel.IsChecked == true)
                        {
                            return true;
                        }
                    }
                }
            }
            foreach (FolderModel folder in SolvedSetFolders)
            {
                foreach (FileModel file in folder.Files)
                {
                    if (file.IsSelected)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        private void PurgeCommand_Execute()
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);

            // Only an explicit No cancels; Yes falls through to the purge.
            if (MessageBox.Show("Purge selected Views and Files?" + "\r\n" + "\r\n" +
                               "Warning: Purged files cannot be recovered and may require re-solving Option Sets.", "Purge Unused", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.No)
            {
                return;
            }

            // The outer catch covers gathering views, the transaction and the folder cleanup.
            // After logging, execution still reaches the reload below.
            try
            {
                // Views are gathered first so they can all be deleted in a single transaction and
                // committed together.
                List<ElementId> deleteViewIds = new List<ElementId>();
                List<FileInfo> deleteFileInfo = new List<FileInfo>();

                foreach (SolvedOptionSet slsOptionSetModel in SolvedSetViews)
                {
                    foreach (ViewGroup slsViewGroup in slsOptionSetModel.ViewGroups)
                    {
                        foreach (ViewModel slsViewModel in slsViewGroup.Views)
                        {
                            if (slsViewModel.IsChecked == true)
                            {
                                deleteViewIds.Add(slsViewModel.View.Id);
                            }
                        }
                    }
                }

                // Skipping the empty case avoids opening a transaction that would change nothing.
                if (deleteViewIds.Count > 0)
                {
                    // Revit only allows document changes inside a started transaction. If Delete
                    // throws, the transaction is disposed uncommitted and rolled back, and the
                    // exception skips the file deletion entirely.
                    using (Transaction trans = new Transaction(doc, "Purge Unused Master Set Views"))
                    {
                        trans.Start();
                        doc.Delete(deleteViewIds);
                        trans.Commit();
                    }
                }

                foreach (FolderModel folder in SolvedSetFolders)
                {
                    foreach (FileModel file in folder.Files)
                    {
                        if (file.IsSelected)
                        {
                            // A per-file try lets the loop carry on after one file fails; each
                            // failing file shows its own error dialog.
                            try
                            {
                                // The main file is deleted before its companion, so a failure on
                                // the .xml leaves the main file already gone. ToLower makes ".DWG"
                                // match too. Path.ChangeExtension maps "Sets\A.dwg" to
                                // "Sets\A.xml". Files with other extensions get no companion
                                // deletion.
                                file.FileInfo.Delete();
                                if (file.FileInfo.Extension.ToLower() == ".dwg")
                                {
                                    File.Delete(Path.ChangeExtension(file.FileInfo.FullName, ".xml"));
                                }
                                else if (file.FileInfo.Extension.ToLower() == ".rvt")
                                {
                                    File.Delete(Path.ChangeExtension(file.FileInfo.FullName, ".xml"));
                                }
                            }
                            catch (Exception ex)
                            {
                                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("purging");
                                Logger.LogError("PurgeCommand_Execute", ex);
                            }
                        }
                    }
                }

                // Runs after every selected file has been attempted, even if some deletions
                // failed, so folders emptied by the purge are removed.
                MasterSetTools.DeleteEmptySolvedSetFolders(doc);
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("purging");
                Logger.LogError("PurgeCommand_Execute", ex);
            }

            // Runs whether or not the purge succeeded, so the lists always reflect what is left in
            // the document and on disk. Replacing the collections refreshes the bindings and
            // clears all selections.
            SolvedSetViews = new ObservableCollection<SolvedOptionSet>(MasterSetTools.GetSolvedSetViews(doc, true));
            SolvedSetFolders = new ObservableCollection<FolderModel>(MasterSetTools.GetSolvedSetFolders(doc, true, IncludeDWG, IncludeRVT));
        }

        private void FileFilter_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(GetType().Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
            // Rebuilds only the folder tree with the current include flags; the view tree and its
            // checks are left alone.
            SolvedSetFolders = new ObservableCollection<FolderModel>(MasterSetTools.GetSolvedSetFolders(doc, true, IncludeDWG, IncludeRVT));
        }

        /// <summary>
        /// The document must be stored before loading, and both flags must be set before
        /// GetSolvedSetFolders, so the first file list has DWG on and RVT off.
        /// </summary>
        public PurgeMasterSet(Document _doc)
        {
            InitializeComponent();
            doc = _doc;
            IncludeDWG = true;
            IncludeRVT = false;

            SolvedSetViews = new ObservableCollection<SolvedOptionSet>(MasterSetTools.GetSolvedSetViews(doc, true));
            SolvedSetFolders = new ObservableCollection<FolderModel>(MasterSetTools.GetSolvedSetFolders(doc, true, IncludeDWG, IncludeRVT));

            // Set last so the XAML bindings resolve against this window's own properties once they
            // are filled.
            this.DataContext = this;
        }
    }
}
