/*
 * Dialog that collects a find string and a replacement path, where the replacement comes from
 * either a local folder browser or a cloud hub, project and folder selection. The constructor
 * stores the document and sets panel visibility, margin and read-only styling from the cloud
 * flags. DataContext is the window itself, so the XAML binds to its dependency properties.
 * OkCommand is gated by a check that also writes ErrorMessage. OK sets DialogResult so the caller
 * can then read FindWhat and ReplaceWith. FindDirectoryCommand fills ReplaceWith, and also
 * APSFolder for a cloud target.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using Autodesk.Revit.DB;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Logging;
using Visibility = System.Windows.Visibility;

namespace GarbeRen.Revit.Views
{
    public partial class FindAndReplaceRevit : Window
    {
        /// <summary>
        /// Document from the constructor; the folder command reads its cloud, workshared and path
        /// state to pick a starting folder.
        /// </summary>
        private Document doc;

        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(FindAndReplaceRevit));
        public string ErrorMessage
        {
            get
            {
                return (string)GetValue(ErrorMessageProperty);
            }
            set
            {
                SetValue(ErrorMessageProperty, value);
            }
        }

        public static readonly DependencyProperty FindWhatProperty = DependencyProperty.Register("FindWhat", typeof(string), typeof(FindAndReplaceRevit));
        public string FindWhat
        {
            get
            {
                return (string)GetValue(FindWhatProperty);
            }
            set
            {
                SetValue(FindWhatProperty, value);
            }
        }

        public static readonly DependencyProperty ReplaceWithProperty = DependencyProperty.Register("ReplaceWith", typeof(string), typeof(FindAndReplaceRevit));
        public string ReplaceWith
        {
            get
            {
                return (string)GetValue(ReplaceWithProperty);
            }
            set
            {
                SetValue(ReplaceWithProperty, value);
            }
        }

        public static readonly DependencyProperty IsToCloudLinkProperty = DependencyProperty.Register("IsToCloudLink", typeof(bool), typeof(FindAndReplaceRevit));
        /// <summary>
        /// Chooses between the hubs browser and the local folder browser in
        /// FindDirectoryCommand_Execute, and decides the read-only styling set in the constructor.
        /// </summary>
        public bool IsToCloudLink
        {
            get
            {
                return (bool)GetValue(IsToCloudLinkProperty);
            }
            set
            {
                SetValue(IsToCloudLinkProperty, value);
            }
        }

        public static readonly DependencyProperty CurrentPathProperty = DependencyProperty.Register("CurrentPath", typeof(string), typeof(FindAndReplaceRevit));
        public string CurrentPath
        {
            get
            {
                return (string)GetValue(CurrentPathProperty);
            }
            set
            {
                SetValue(CurrentPathProperty, value);
            }
        }

        /// <summary>
        /// Set to the folder picked in the hubs browser; the local folder path never sets it.
        /// </summary>
        public static readonly DependencyProperty APSFolderProperty = DependencyProperty.Register("APSFolder", typeof(APSFolder), typeof(FindAndReplaceRevit));
        public APSFolder APSFolder
        {
            get
            {
                return (APSFolder)GetValue(APSFolderProperty);
            }
            set
            {
                SetValue(APSFolderProperty, value);
            }
        }

        public static readonly DependencyProperty ReadOnlyBackgroundColorProperty = DependencyProperty.Register("ReadOnlyBackgroundColor", typeof(SolidColorBrush), typeof(FindAndReplaceRevit));
        public SolidColorBrush ReadOnlyBackgroundColor
        {
            get
            {
                return (SolidColorBrush)GetValue(ReadOnlyBackgroundColorProperty);
            }
            set
            {
                SetValue(ReadOnlyBackgroundColorProperty, value);
            }
        }

        public static readonly DependencyProperty ReadOnlyBorderBrushColorProperty = DependencyProperty.Register("ReadOnlyBorderBrushColor", typeof(SolidColorBrush), typeof(FindAndReplaceRevit));
        public SolidColorBrush ReadOnlyBorderBrushColor
        {
            get
            {
                return (SolidColorBrush)GetValue(ReadOnlyBorderBrushColorProperty);
            }
            set
            {
                SetValue(ReadOnlyBorderBrushColorProperty, value);
            }
        }

        public static readonly DependencyProperty ReplaceToolTipProperty = DependencyProperty.Register("ReplaceToolTip", typeof(string), typeof(FindAndReplaceRevit));
        public string ReplaceToolTip
        {
            get
            {
                return (string)GetValue(ReplaceToolTipProperty);
            }
            set
            {
                SetValue(ReplaceToolTipProperty, value);
            }
        }

        /// <summary>
        /// Margin string in WPF Thickness order (left, top, right, bottom); the constructor widens
        /// the right side from 10 to 40 when the cloud controls are visible.
        /// </summary>
        public static readonly DependencyProperty CloudMarginProperty = DependencyProperty.Register("CloudMargin", typeof(string), typeof(FindAndReplaceRevit));
        public string CloudMargin
        {
            get
            {
                return (string)GetValue(CloudMarginProperty);
            }
            set
            {
                SetValue(CloudMarginProperty, value);
            }
        }

        /// <summary>
        /// Hidden rather than Collapsed, so the element keeps its layout space when not shown.
        /// </summary>
        public static DependencyProperty RevitLinkManagerVisProperty = DependencyProperty.Register("RevitLinkManagerVis", typeof(Visibility), typeof(FindAndReplaceRevit));
        public Visibility RevitLinkManagerVis
        {
            get
            {
                return (Visibility)GetValue(RevitLinkManagerVisProperty);
            }
            set
            {
                SetValue(RevitLinkManagerVisProperty, value);
            }
        }

        /// <summary>
        /// Each get returns a new RelayCommand whose CanExecute runs OkCommand_CanExecute, so every
        /// evaluation also rewrites ErrorMessage.
        /// </summary>
        public ICommand OkCommand
        {
            get
            {
                return new RelayCommand(a => OkCommand_Execute(), obj => OkCommand_CanExecute(obj));
            }
        }

        /// <summary>
        /// Validation doubles as the error display. For example, FindWhat "abc " fails the trim
        /// check and sets the spaces message, while "abc" with ReplaceWith "" passes and clears the
        /// message. The Trim on ReplaceWith relies on the constructor having set it to an empty
        /// string.
        /// </summary>
        private bool OkCommand_CanExecute(object obj)
        {
            // Checked first, so an empty FindWhat reports this message even when ReplaceWith also
            // has spaces.
            if (string.IsNullOrEmpty(FindWhat))
            {
                ErrorMessage = "'Find what' cannot be empty.";
                return false;
            }
            else if (FindWhat.Trim() != FindWhat || ReplaceWith.Trim() != ReplaceWith)
            {
                ErrorMessage = "'Find what' and 'Repalce with' " + "\r\n" + "cannot contain leading or trailing spaces.";
                return false;
            }
            else
            {
                ErrorMessage = "";
                return true;
            }
        }

        private void OkCommand_Execute()
        {
            Logger.LogDebug($"FindAndReplaceRevit.OkCommand_Execute");
            // A true DialogResult makes ShowDialog return true to the caller, which then reads
            // FindWhat and ReplaceWith.
            DialogResult = true;
            this.Close();
        }

        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(a => CancelCommand_Execute(), obj => CancelCommand_CanExecute(obj));
            }
        }

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute()
        {
            Logger.LogDebug($"FindAndReplaceRevit.CancelCommand_Execute");
            // Closes without setting DialogResult, so ShowDialog returns false to the caller.
            this.Close();
        }

        public ICommand FindDirectoryCommand
        {
            get
            {
                return new RelayCommand(a => FindDirectoryCommand_Execute(), obj => FindDirectoryCommand_CanExecute(obj));
            }
        }

        private bool FindDirectoryCommand_CanExecute(object obj)
        {
            return true;
        }

        private void FindDirectoryCommand_Execute()
        {
            Logger.LogDebug($"FindAndReplaceRevit.FindDirectoryCommand_Execute");
            // Cloud targets use the hubs browser; local targets use the Windows Forms folder
            // browser below.
            if (IsToCloudLink)
            {
                var hbvm = new HubsBrowserViewModel(false);
                var hb = new HubsBrowser(hbvm);
                var result = hb.ShowDialog();
                if (result == true)
                {
                    // Runs only after the hubs browser returns true; the hub and project are
                    // looked up from the ids carried by the selected folder.
                    APSFolder = hbvm.SelFolder;
                    hbvm.SelProject = APSTools.GetAPSProject(hbvm.SelFolder.HubId, hbvm.SelFolder.ProjectId);
                    hbvm.SelHub = APSTools.GetAPSHub(hbvm.SelFolder.HubId);
                    // The path starts with the hub and project names and gains one segment for
                    // each accepted folder in SelFolders.
                    var APSDocPath = $"Autodesk Docs://{hbvm.SelHub.Name}/{hbvm.SelProject.Name}";
                    var count = 0;
                    // SelFolders is walked in order, and count tracks the index so the next
                    // folder's name can be read.
                    foreach (var f in hbvm.SelFolders)
                    {
                        try
                        {
                            if (count <= hbvm.SelFolders.Count - 1)
                            {
                                // The last folder is appended without any lookup.
                                if (count == hbvm.SelFolders.Count - 1)
                                {
                                    APSDocPath += $"/{f.Name}";
                                }
                                else
                                {
                                    // For an inner folder, looks for the next folder's name under
                                    // this folder's id and adds this segment only when the lookup
                                    // returns a folder. Example: for folders A, B, C, A is added
                                    // if B is found under A, B is added if C is found under B, and
                                    // C is always added.
                                    var af = APSTools.GetAPSFolder(hbvm.SelHub.Id, hbvm.SelProject.Id, f.Id, hbvm.SelFolders[count + 1].Name);
                                    if (af != null || count == hbvm.SelFolders.Count - 1)
                                    {
                                        APSDocPath += $"/{f.Name}";
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // A throwing lookup is logged and that folder's segment is left out,
                            // but the walk goes on.
                            Logger.LogWarning(ex);
                        }
                        // Incremented outside the try, so an exception still moves the index
                        // forward.
                        count += 1;
                    }
                    // The built path replaces ReplaceWith as a whole; the constructor's tooltip
                    // describes this box as read-only for cloud targets.
                    ReplaceWith = APSDocPath;
                }
            }
            else
            {
                // Picks the browser's starting folder. A cloud model uses the path from
                // GetGarbeRenXML, a workshared model uses its central model, and anything else
                // uses the document's own file.
                FileInfo curFile;
                if (doc.IsModelInCloud)
                {
                    var path = GarbeRenDefaults.GetGarbeRenXML(doc);
                    curFile = new FileInfo(path);
                }
                else
                {
                    if (doc.IsWorkshared)
                    {
                        curFile = new FileInfo(ModelPathUtils.ConvertModelPathToUserVisiblePath(doc.GetWorksharingCentralModelPath()));
                    }
                    else
                    {
                        curFile = new FileInfo(doc.PathName);
                    }
                }
                // The browser opens at curFile's directory, and ReplaceWith changes only when the
                // user confirms with OK.
                var fb = new System.Windows.Forms.FolderBrowserDialog();
                fb.SelectedPath = curFile.DirectoryName;
                if (fb.ShowDialog() == System.Windows.Forms.DialogResult.OK) ReplaceWith = fb.SelectedPath;
            }
        }

        /// <summary>
        /// Sets FindWhat and ReplaceWith to empty strings before DataContext is assigned, so
        /// validation has strings to check from the first evaluation.
        /// </summary>
        public FindAndReplaceRevit(Document _doc, string _currentPath, bool toCloud)
        {
            // This call is required by the designer.
            InitializeComponent();

            doc = _doc;
            FindWhat = "";
            ReplaceWith = "";
            CurrentPath = _currentPath;
            IsToCloudLink = toCloud;

            // Cloud controls show when either the target or the current document is in the cloud,
            // and the wider right margin leaves room for them.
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

            // Only the target flag decides this styling; a cloud document with a local target
            // leaves ReadOnlyBackgroundColor unset and has no tooltip.
            if (IsToCloudLink)
            {
                ReadOnlyBackgroundColor = Brushes.Gainsboro;
                ReadOnlyBorderBrushColor = Brushes.Gray;
                ReplaceToolTip = "This text box is read only due to how ACC handles file paths.  To modify the path please select the ellipses to navigate to the proper folder where the path is modified to match the expected results.";
            }
            else
            {
                ReadOnlyBorderBrushColor = Brushes.DarkGray;
            }

            // Starts blank, and OkCommand_CanExecute fills it whenever the command is evaluated.
            ErrorMessage = "";
            DataContext = this;
        }
    }
}
