/*
 * Runs a modal find-and-replace dialog for a path string. The constructor stores the document,
 * clears both texts and sets layout and styling based on whether the target is a cloud link. The
 * OK command is enabled only while the inputs are valid, and it closes the dialog with a true
 * result. The caller then reads FindWhat and ReplaceWith. The browse command fills ReplaceWith in
 * one of two ways: from an Autodesk Docs folder chosen in a hub browser, or from a local folder
 * chosen in a Windows Forms folder dialog that opens near the current model.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services.ViewModels;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;
using RelayCommand = GarbeRen.Revit.Helpers.RelayCommand;

namespace GarbeRen.Revit.Views;

public partial class FindAndReplaceRevit
{
  /// <summary>
  /// The constructor sets this, and only the local browse branch reads it to find the start folder.
  /// </summary>
  private Document doc;
  public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(FindAndReplaceRevit));
  public string ErrorMessage
  {
    get => Conversions.ToString(GetValue(ErrorMessageProperty));

    set => SetValue(ErrorMessageProperty, value);
  }

  public static readonly DependencyProperty FindWhatProperty = DependencyProperty.Register("FindWhat", typeof(string), typeof(FindAndReplaceRevit));
  public string FindWhat
  {
    get => Conversions.ToString(GetValue(FindWhatProperty));

    set => SetValue(FindWhatProperty, value);
  }

  public static readonly DependencyProperty ReplaceWithProperty = DependencyProperty.Register("ReplaceWith", typeof(string), typeof(FindAndReplaceRevit));
  public string ReplaceWith
  {
    get => Conversions.ToString(GetValue(ReplaceWithProperty));

    set => SetValue(ReplaceWithProperty, value);
  }

  /// <summary>
  /// Switches the browse command between the cloud hub browser and the local folder dialog, and
  /// turns on the read-only styling for ReplaceWith.
  /// </summary>
  public static readonly DependencyProperty IsToCloudLinkProperty = DependencyProperty.Register("IsToCloudLink", typeof(bool), typeof(FindAndReplaceRevit));
  public bool IsToCloudLink
  {
    get => Conversions.ToBoolean(GetValue(IsToCloudLinkProperty));

    set => SetValue(IsToCloudLinkProperty, value);
  }

  public static readonly DependencyProperty CurrentPathProperty = DependencyProperty.Register("CurrentPath", typeof(string), typeof(FindAndReplaceRevit));
  public string CurrentPath
  {
    get => Conversions.ToString(GetValue(CurrentPathProperty));

    set => SetValue(CurrentPathProperty, value);
  }

  public static readonly DependencyProperty APSFolderProperty = DependencyProperty.Register("APSFolder", typeof(APSFolder), typeof(FindAndReplaceRevit));
  public APSFolder APSFolder
  {
    get => (APSFolder)GetValue(APSFolderProperty);

    set => SetValue(APSFolderProperty, value);
  }

  public static readonly DependencyProperty ReadOnlyBackgroundColorProperty = DependencyProperty.Register("ReadOnlyBackgroundColor", typeof(SolidColorBrush), typeof(FindAndReplaceRevit));
  public SolidColorBrush ReadOnlyBackgroundColor
  {
    get => (SolidColorBrush)GetValue(ReadOnlyBackgroundColorProperty);

    set => SetValue(ReadOnlyBackgroundColorProperty, value);
  }

  public static readonly DependencyProperty ReadOnlyBorderBrushColorProperty = DependencyProperty.Register("ReadOnlyBorderBrushColor", typeof(SolidColorBrush), typeof(FindAndReplaceRevit));
  public SolidColorBrush ReadOnlyBorderBrushColor
  {
    get => (SolidColorBrush)GetValue(ReadOnlyBorderBrushColorProperty);

    set => SetValue(ReadOnlyBorderBrushColorProperty, value);
  }

  public static readonly DependencyProperty ReplaceToolTipProperty = DependencyProperty.Register("ReplaceToolTip", typeof(string), typeof(FindAndReplaceRevit));
  public string ReplaceToolTip
  {
    get => Conversions.ToString(GetValue(ReplaceToolTipProperty));

    set => SetValue(ReplaceToolTipProperty, value);
  }

  public static readonly DependencyProperty CloudMarginProperty = DependencyProperty.Register("CloudMargin", typeof(string), typeof(FindAndReplaceRevit));
  public string CloudMargin
  {
    get => Conversions.ToString(GetValue(CloudMarginProperty));

    set => SetValue(CloudMarginProperty, value);
  }

  public static DependencyProperty RevitLinkManagerVisProperty = DependencyProperty.Register("RevitLinkManagerVis", typeof(Visibility), typeof(FindAndReplaceRevit));
  public Visibility RevitLinkManagerVis
  {
    // Visibility is an enum whose underlying type is byte, so the boxed value is converted through
    // byte and then cast back.
    get => (Visibility)Conversions.ToByte(GetValue(RevitLinkManagerVisProperty));

    set => SetValue(RevitLinkManagerVisProperty, value);
  }

  public ICommand OkCommand
  {
    // Each time the property is read, a new command object is created around the same execute and
    // can-execute methods.
    get { return new RelayCommand(a0 => OkCommand_Execute(), OkCommand_CanExecute); }
  }

  private bool OkCommand_CanExecute(object obj)
  {
    // Validation writes ErrorMessage as a side effect, so the bound error text updates every time
    // the command's state is queried.
    if (string.IsNullOrEmpty(this.FindWhat))
    {
      this.ErrorMessage = "'Find what' cannot be empty.";
      return false;
    }
    else if (FindWhat.Trim() != FindWhat || ReplaceWith.Trim() != ReplaceWith)
    {
      // For example, " Level" trims to "Level", which differs from the input, so OK stays disabled
      // until the leading space is removed.
      this.ErrorMessage = "'Find what' and 'Repalce with' \r\ncannot contain leading or trailing spaces.";
      return false;
    }
    else
    {
      this.ErrorMessage = "";
      return true;
    }
  }

  private void OkCommand_Execute()
  {
    Logger.LogDebug($"{nameof(FindAndReplaceRevit)}.{nameof(OkCommand_Execute)}", []);

    // Setting DialogResult to true is what makes ShowDialog return true to the caller. Cancel
    // closes without setting it.
    this.DialogResult = true;

    this.Close();
  }
  public ICommand CancelCommand
  {
    get { return new RelayCommand(a0 => CancelCommand_Execute(), CancelCommand_CanExecute); }
  }

  private bool CancelCommand_CanExecute(object obj)
  {
    return true;
  }

  private void CancelCommand_Execute()
  {
    Logger.LogDebug($"{nameof(FindAndReplaceRevit)}.{nameof(CancelCommand_Execute)}", []);
    this.Close();
  }

  public ICommand FindDirectoryCommand
  {
    get { return new RelayCommand(a0 => FindDirectoryCommand_Execute(), FindDirectoryCommand_CanExecute); }
  }

  private bool FindDirectoryCommand_CanExecute(object obj)
  {
    return true;
  }

  private void FindDirectoryCommand_Execute()
  {
    Logger.LogDebug($"{nameof(FindAndReplaceRevit)}.{nameof(FindDirectoryCommand_Execute)}", []);
    if (IsToCloudLink)
    {
      // The hub browser fills SelFolder and the SelFolders chain. The hub and project are then
      // fetched from the folder's ids, because the display name needs their names.
      var hbViewModel = new HubsBrowserViewModel(false);
      HubsBrowser hubsBrowser = new HubsBrowser(hbViewModel);
      bool? result = hubsBrowser.ShowDialog();
      if (result.GetValueOrDefault())
      {
        this.APSFolder = hbViewModel.SelFolder;
        hbViewModel.SelProject = APSTools.GetAPSProject(hbViewModel.SelFolder.HubId, hbViewModel.SelFolder.ProjectId);
        hbViewModel.SelHub = APSTools.GetAPSHub(hbViewModel.SelFolder.HubId);

        string displayName = $"Autodesk Docs://{hbViewModel.SelHub.Name}/{hbViewModel.SelProject.Name}";
        // The index i tracks the position of selFolder in SelFolders, so that at each step the
        // next folder's name can be read.
        int i = 0;
        foreach (var selFolder in hbViewModel.SelFolders)
        {
          try
          {
            // The last folder is added without a lookup. Each earlier folder is added only if the
            // next folder's name is found beneath it.
            if (i > hbViewModel.SelFolders.Count - 1)
              continue;
            else if (i == hbViewModel.SelFolders.Count - 1)
              displayName = $"{displayName}/{selFolder.Name}";
            else
            {
              APSFolder tmpFolder = APSTools.GetAPSFolder(hbViewModel.SelHub.Id, hbViewModel.SelProject.Id, selFolder.Id, hbViewModel.SelFolders[i + 1].Name, SearchOption.AllDirectories);
              if (tmpFolder != null || i == hbViewModel.SelFolders.Count - 1)
                displayName = $"{displayName}/{selFolder.Name}";
            }
          }
          catch (Exception ex)
          {
            // If a lookup throws, the error is logged and that folder's name is left out of the
            // path, but the loop continues.
            Logger.LogWarning(ex);
          }
          finally
          {
            // The index is incremented in finally, so it stays in step with the foreach item even
            // after an exception or continue.
            i += 1;
          }
        }

        this.ReplaceWith = displayName;
      }
    }
    else
    {
      // The start folder comes from the path given by GarbeRenDefaults.GetGarbeRenXML for cloud
      // models. For workshared models it is the central model's user-visible path, and otherwise
      // the document's own path.
      FileInfo fi;
      if (doc.IsModelInCloud)
      {
        string dcPath = GarbeRenDefaults.GetGarbeRenXML(doc);
        fi = new FileInfo(dcPath);
      }
      else
      {
        if (doc.IsWorkshared)
          fi = new FileInfo(ModelPathUtils.ConvertModelPathToUserVisiblePath(doc.GetWorksharingCentralModelPath()));
        else
        {
          fi = new FileInfo(doc.PathName);
        }
      }
      // The folder dialog opens at the directory of the model path worked out above. ReplaceWith
      // changes only if the user clicks OK.
      var fBrowser = new System.Windows.Forms.FolderBrowserDialog();
      fBrowser.SelectedPath = fi.DirectoryName;
      if (fBrowser.ShowDialog() == System.Windows.Forms.DialogResult.OK)
        this.ReplaceWith = fBrowser.SelectedPath;
    }
  }

  public FindAndReplaceRevit(Document _doc, string _currentPath, bool toCloud)
  {
    InitializeComponent();
    doc = _doc;
    FindWhat = "";
    ReplaceWith = "";
    CurrentPath = _currentPath;
    IsToCloudLink = toCloud;
    // The link-manager control and the wider right margin are shown when either the target or the
    // current document is in the cloud. This is a different test from the one used for the
    // read-only styling below.
    if (toCloud || doc.IsModelInCloud)
    {
      RevitLinkManagerVis = Visibility.Visible;
      CloudMargin = "5,10,40,10";
    }
    else
    {
      RevitLinkManagerVis = Visibility.Hidden;
      CloudMargin = "5,10,10,10";
    }
    if (IsToCloudLink)
    {
      // The grey styling and explanatory tooltip are applied only for cloud targets, where
      // ReplaceWith is filled by the browse command.
      ReadOnlyBackgroundColor = Brushes.Gainsboro;
      ReadOnlyBorderBrushColor = Brushes.Gray;
      this.ReplaceToolTip = "This text box is read only due to how ACC handles file paths.  To modify the path please select the ellipses to navigate to the proper folder where the path is modified to match the expected results.";
    }
    else
    {
      // For a local target, only the border brush is set, and the background is left at its
      // default.
      ReadOnlyBorderBrushColor = Brushes.DarkGray;
    }
    ErrorMessage = "";
    DataContext = this;
  }
}
