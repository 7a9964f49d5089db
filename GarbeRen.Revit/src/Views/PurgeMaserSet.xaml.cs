/*
 * Shows the solved option set views of a Revit document and the files in its solved set folders,
 * lets the user check and expand them, and purges the checked items. The constructor loads both
 * collections through MasterSetTools and binds the window to itself. The checkbox handlers push a
 * parent's state down to its children. The purge command is enabled only while something is
 * checked. When run, it deletes the checked views in one transaction, deletes the checked files
 * and their matching .xml files, removes empty folders, and then reloads both lists.
 */
using Autodesk.Revit.DB;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;

using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
  public partial class PurgeMasterSet : Window
  {
    /// <summary>
    /// The Revit document given to the constructor. It is used for the delete transaction and for
    /// every reload through MasterSetTools.
    /// </summary>
    private Document doc;

    /// <summary>
    /// Registered as dependency properties so bindings notice when a whole collection is replaced,
    /// which happens after a purge and after a file filter change.
    /// </summary>
    public static readonly DependencyProperty SolvedSetViewsProperty = DependencyProperty.Register("SolvedSetViews", typeof(ObservableCollection<SolvedOptionSet>), typeof(PurgeMasterSet));
    public static readonly DependencyProperty SolvedSetFoldersProperty = DependencyProperty.Register("SolvedSetFolders", typeof(ObservableCollection<FolderModel>), typeof(PurgeMasterSet));

    /// <summary>
    /// These flags are passed to GetSolvedSetFolders to choose which file types are listed. The
    /// constructor starts with DWG on and RVT off.
    /// </summary>
    public static readonly DependencyProperty IncludeDWGProperty = DependencyProperty.Register("IncludeDWG", typeof(bool), typeof(PurgeMasterSet));
    public static readonly DependencyProperty IncludeRVTProperty = DependencyProperty.Register("IncludeRVT", typeof(bool), typeof(PurgeMasterSet));

    public ObservableCollection<SolvedOptionSet> SolvedSetViews
    {
      get { return (ObservableCollection<SolvedOptionSet>)GetValue(SolvedSetViewsProperty); }
      set { SetValue(SolvedSetViewsProperty, value); }
    }

    public ObservableCollection<FolderModel> SolvedSetFolders
    {
      get { return (ObservableCollection<FolderModel>)GetValue(SolvedSetFoldersProperty); }
      set { SetValue(SolvedSetFoldersProperty, value); }
    }

    public bool IncludeDWG
    {
      get { return (bool)GetValue(IncludeDWGProperty); }
      set { SetValue(IncludeDWGProperty, value); }
    }

    public bool IncludeRVT
    {
      get { return (bool)GetValue(IncludeRVTProperty); }
      set { SetValue(IncludeRVTProperty, value); }
    }

    private void CheckAll_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(CheckAll_Click)}");
      CheckAllViews(true);
      CheckAllFiles(true);
    }

    private void CheckNone_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(CheckNone_Click)}");
      CheckAllViews(false);
      CheckAllFiles(false);
    }

    private void CheckAllViews_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(CheckAllViews_Click)}");
      CheckAllViews(true);
    }

    private void UnCheckAllViews_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(UnCheckAllViews_Click)}");
      CheckAllViews(false);
    }

    private void CheckAllFiles_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(CheckAllFiles_Click)}");
      CheckAllFiles(true);
    }

    private void UnCheckAllFiles_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(UnCheckAllFiles_Click)}");
      CheckAllFiles(false);
    }

    /// <summary>
    /// Hands each set to its own CheckAll, which handles the state of the groups and views nested
    /// inside it.
    /// </summary>
    private void CheckAllViews(bool chk)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(CheckAllViews)}");
      foreach (var set in SolvedSetViews)
        set.CheckAll(chk);
    }

    /// <summary>
    /// Sets the folder's own flag and its files separately, so the folder checkbox and its contents
    /// stay in step.
    /// </summary>
    private void CheckAllFiles(bool chk)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(CheckAllFiles)}");
      foreach (var folder in SolvedSetFolders)
      {
        folder.IsSelected = chk;
        folder.SelAllFiles(chk);
      }
    }

    private void ExpandAll_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(ExpandAll_Click)}");
      ExpandAllViews(true);
      ExpandAllFiles(true);
    }

    private void CollapseAll_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(CollapseAll_Click)}");
      ExpandAllViews(false);
      ExpandAllFiles(false);
    }

    private void ExpandAllViews_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(ExpandAllViews_Click)}");
      ExpandAllViews(true);
    }

    private void CollapseAllViews_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(CollapseAllViews_Click)}");
      ExpandAllViews(false);
    }

    private void ExpandAllFiles_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(ExpandAllFiles_Click)}");
      ExpandAllFiles(true);
    }

    private void CollapseAllFiles_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(CollapseAllFiles_Click)}");
      ExpandAllFiles(false);
    }

    private void ExpandAllViews(bool exp)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(ExpandAllViews)}");
      foreach (var set in SolvedSetViews)
        set.ExpandAll(exp);
    }

    /// <summary>
    /// Expands or collapses the folder node itself and then its files, in the same way
    /// CheckAllFiles handles selection.
    /// </summary>
    private void ExpandAllFiles(bool exp)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(ExpandAllFiles)}");
      foreach (var f in SolvedSetFolders)
      {
        f.IsExpanded = exp;
        f.ExpandAllFiles(exp);
      }
    }

    private void CheckSolvedSet_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(CheckSolvedSet_Click)}");
      // Assumes this handler is wired to a CheckBox whose DataContext is a SolvedOptionSet. Any
      // other sender or context throws InvalidCastException.
      CheckBox chk = (CheckBox)sender;
      SolvedOptionSet s = (SolvedOptionSet)chk.DataContext;
      // Takes the set's current IsChecked value and applies it to everything inside the set.
      s.CheckAll(s.IsChecked);
    }

    private void ViewGroup_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(ViewGroup_Click)}");
      CheckBox chk = (CheckBox)sender;
      ViewGroup g = (ViewGroup)chk.DataContext;
      // IsChecked is nullable here, and .Value throws InvalidOperationException if the group is in
      // the null (indeterminate) state.
      g.CheckAllViews(g.IsChecked.Value, false);
    }

    private void FolderModel_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(FolderModel_Click)}");
      CheckBox chk = (CheckBox)sender;
      FolderModel f = (FolderModel)chk.DataContext;
      // Cascades the folder's selection to all of its files, matching the folder loop in
      // CheckAllFiles.
      f.SelAllFiles(f.IsSelected);
    }

    private void Close_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(Close_Click)}");
      Close();
    }

    /// <summary>
    /// The getter builds a new RelayCommand every time the property is read.
    /// </summary>
    public System.Windows.Input.ICommand PurgeCommand => new RelayCommand(a => PurgeCommand_Execute(), PurgeCommand_CanExecute);

    /// <summary>
    /// Walks every view and then every file and returns true at the first checked item. With
    /// nothing checked, or with empty collections, it returns false and the purge cannot run.
    /// </summary>
    private bool PurgeCommand_CanExecute(object obj)
    {
      foreach (var solvedSets in SolvedSetViews)
      {
        foreach (var viewGroup in solvedSets.ViewGroups)
        {
          foreach (var view in viewGroup.Views)
          {
            if (view.IsChecked == true)
              return true;
          }
        }
      }

      foreach (var folder in SolvedSetFolders)
      {
        foreach (var file in folder.Files)
        {
          if (file.IsSelected == true)
            return true;
        }
      }

      return false;
    }

    private void PurgeCommand_Execute()
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(PurgeCommand_Execute)}");
      MessageBoxResult result = System.Windows.MessageBox.Show("Purge selected Views and Files?" +
                                                        "\r\n\r\nWarning: Purged files cannot be recovered and may require re-solving Option Sets.", "Purge Unused",
          MessageBoxButton.YesNo, MessageBoxImage.Warning);

      // Only an explicit No cancels. A Yes falls through to the deletion.
      if (result == MessageBoxResult.No)
        return;

      try
      {
        // View ids are collected first so all views go to a single Delete call inside one Revit
        // transaction, which Revit requires for changing the model.
        List<ElementId> viewIds = new List<ElementId>();
        foreach (SolvedOptionSet solvedSets in SolvedSetViews)
        {
          foreach (ViewGroup viewGroup in solvedSets.ViewGroups)
          {
            foreach (ViewModel view in viewGroup.Views)
            {
              if (view.IsChecked == true)
                viewIds.Add(view.View.Id);
            }
          }
        }

        // Skips opening a transaction when no view is checked.
        if (viewIds.Count > 0)
        {
          using (Transaction trans = new Transaction(doc, "Purge Unused Master Set Views"))
          {
            trans.Start();
            doc.Delete(viewIds);
            trans.Commit();
          }
        }

        foreach (FolderModel folder in SolvedSetFolders)
        {
          foreach (FileModel file in folder.Files)
          {
            if (file.IsSelected)
            {
              // Each file has its own try, so a failed deletion is logged and reported while the
              // remaining files are still processed.
              try
              {
                file.FileInfo.Delete();

                // Lowercasing the extension makes ".DWG" match as well. For a DWG or RVT file, the
                // file with the same name and an .xml extension is also deleted, so "Plan.dwg"
                // removes "Plan.xml". File.Delete does not throw if that .xml file does not exist.
                if (file.FileInfo.Extension.ToLower() == ".dwg")
                  File.Delete(Path.ChangeExtension(file.FileInfo.FullName, ".xml"));
                else if (file.FileInfo.Extension.ToLower() == ".rvt")
                  File.Delete(Path.ChangeExtension(file.FileInfo.FullName, ".xml"));
              }
              catch (Exception ex)
              {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("purging");
                Logger.LogError($"PurgeCommand_Execute", ex);
              }
            }
          }
        }

        // Runs after the file loop so that folders emptied by this purge are removed too.
        MasterSetTools.DeleteEmptySolvedSetFolders(doc);
      }
      catch (Exception ex)
      {
        // Catches failures from view deletion or folder cleanup. Files deleted before the failure
        // stay deleted.
        Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("purging");
        Logger.LogError($"PurgeCommand_Execute", ex);
      }

      // Both lists are reloaded whether or not the purge succeeded, so the window shows what
      // remains. Previous check and expand states are discarded.
      SolvedSetViews = new ObservableCollection<SolvedOptionSet>(MasterSetTools.GetSolvedSetViews(doc, true));
      SolvedSetFolders = new ObservableCollection<FolderModel>(MasterSetTools.GetSolvedSetFolders(doc, true, IncludeDWG, IncludeRVT));
    }

    private void FileFilter_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{nameof(PurgeMasterSet)}.{nameof(FileFilter_Click)}");
      // A file type checkbox change rebuilds only the folder list. The view list and its check
      // states are kept.
      SolvedSetFolders = new ObservableCollection<FolderModel>(MasterSetTools.GetSolvedSetFolders(doc, true, IncludeDWG, IncludeRVT));
    }

    public PurgeMasterSet(Document _doc)
    {
      // The XAML must be loaded before the dependency properties are set below.
      InitializeComponent();

      doc = _doc;
      IncludeDWG = true;
      IncludeRVT = false;

      SolvedSetViews = new ObservableCollection<SolvedOptionSet>(MasterSetTools.GetSolvedSetViews(doc, true));
      SolvedSetFolders = new ObservableCollection<FolderModel>(MasterSetTools.GetSolvedSetFolders(doc, true, IncludeDWG, IncludeRVT));

      // Set last, so bindings resolve against this window's own properties once both collections
      // are filled.
      DataContext = this;
    }
  }
}
