/*
 * Backs a modal browser over the hub, project and folder tree from Autodesk Platform Services,
 * letting the user pick a folder or, when IsShowItem is set, a file. Constructors load the hubs
 * and the user information up front. The view then fills each selected node's children on demand
 * through GetSubItemsCommand, which renews the token first and writes APSTools results into the
 * selected hub, project or folder objects. OK and Cancel close the window passed as parameter by
 * setting its DialogResult. Folder creation reuses the same reload, and project search re-fetches
 * and narrows the hub's list.
 */
#region namespace

using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Views;
#endregion

namespace GarbeRen.Revit.ViewModels
{
    public class HubsBrowserViewModel : DependencyObject
    {
        /// <summary>
        /// The constructor chain always sets this, either to the caller's handler or to a fresh
        /// one. GetSubItemsCommand uses it to renew an expired token.
        /// </summary>
        private TokenHandler _tokenHandler;

        #region Members
        // Error Message
        public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register("ErrorMessage", typeof(string), typeof(HubsBrowserViewModel));
        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }

        // User Information
        public static readonly DependencyProperty APSUserInformationProperty =
            DependencyProperty.Register("APSUserInformation", typeof(string), typeof(HubsBrowserViewModel));
        public string APSUserInformation
        {
            get { return (string)GetValue(APSUserInformationProperty); }
            set { SetValue(APSUserInformationProperty, value); }
        }

        // Hubs
        public static DependencyProperty HubsProperty =
            DependencyProperty.Register("Hubs", typeof(ObservableCollection<APSHub>), typeof(HubsBrowserViewModel));
        /// <summary>
        /// Stays unset when the hub-fetching constructor gets no list back.
        /// </summary>
        public ObservableCollection<APSHub> Hubs
        {
            get { return (ObservableCollection<APSHub>)GetValue(HubsProperty); }
            set { SetValue(HubsProperty, value); }
        }

        // Selected Hub
        public static DependencyProperty SelHubProperty =
            DependencyProperty.Register("SelHub", typeof(APSHub), typeof(HubsBrowserViewModel));
        public APSHub SelHub
        {
            get { return (APSHub)GetValue(SelHubProperty); }
            set { SetValue(SelHubProperty, value); }
        }

        // Selected Project
        public static DependencyProperty SelProjectProperty =
            DependencyProperty.Register("SelProject", typeof(APSProject), typeof(HubsBrowserViewModel));
        public APSProject SelProject
        {
            get { return (APSProject)GetValue(SelProjectProperty); }
            set { SetValue(SelProjectProperty, value); }
        }

        // Selected Folder
        public static DependencyProperty SelFolderProperty =
            DependencyProperty.Register("SelFolder", typeof(APSFolder), typeof(HubsBrowserViewModel));
        public APSFolder SelFolder
        {
            get { return (APSFolder)GetValue(SelFolderProperty); }
            set { SetValue(SelFolderProperty, value); }
        }

        // Selected Item
        public static DependencyProperty SelItemProperty =
            DependencyProperty.Register("SelItem", typeof(APSItem), typeof(HubsBrowserViewModel));
        public APSItem SelItem
        {
            get { return (APSItem)GetValue(SelItemProperty); }
            set { SetValue(SelItemProperty, value); }
        }

        // Show Item
        public static readonly DependencyProperty IsShowItemProperty =
            DependencyProperty.Register("IsShowItem", typeof(bool), typeof(HubsBrowserViewModel));
        /// <summary>
        /// False means folder mode and true means item mode. This decides which selection OK
        /// requires and whether GetSubItemsCommand loads files.
        /// </summary>
        public bool IsShowItem
        {
            get { return (bool)GetValue(IsShowItemProperty); }
            set { SetValue(IsShowItemProperty, value); }
        }

        // File Type to Show
        public static readonly DependencyProperty FilterItemTypeProperty =
            DependencyProperty.Register("FilterItemType", typeof(APSFileType), typeof(HubsBrowserViewModel));
        /// <summary>
        /// Both list-building constructors set this to All. Any other value keeps only items whose
        /// FileExtension equals it.
        /// </summary>
        public APSFileType FilterItemType
        {
            get { return (APSFileType)GetValue(FilterItemTypeProperty); }
            set { SetValue(FilterItemTypeProperty, value); }
        }

        // Selected Folders
        public static DependencyProperty SelFoldersProperty =
            DependencyProperty.Register("SelFolders", typeof(List<APSFolder>), typeof(HubsBrowserViewModel));
        public List<APSFolder> SelFolders
        {
            get { return (List<APSFolder>)GetValue(SelFoldersProperty); }
            set { SetValue(SelFoldersProperty, value); }
        }

        // Search Text
        public static readonly DependencyProperty SearchTextProperty =
            DependencyProperty.Register("SearchText", typeof(string), typeof(HubsBrowserViewModel), new PropertyMetadata(string.Empty));
        /// <summary>
        /// Defaults to an empty string, which SortProjectsCommand treats as no filter.
        /// </summary>
        public string SearchText
        {
            get { return (string)GetValue(SearchTextProperty); }
            set { SetValue(SearchTextProperty, value); }
        }
        #endregion

        #region Commands and Methods

        // OK command
        public ICommand OKCommand
        {
            get
            {
                // Each read builds a new RelayCommand; the handlers keep no state between runs.
                return new RelayCommand(OKCommand_Execute, OKCommand_CanExecute);
            }
        }

        private bool OKCommand_CanExecute(object obj)
        {
            // In item mode OK needs a selected item, and in folder mode a selected folder. The
            // other selection is not checked.
            if (IsShowItem && SelItem == null)
                return false;
            else if (!IsShowItem && SelFolder == null)
                return false;

            return true;
        }

        private void OKCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(HubsBrowserViewModel), nameof(OKCommand_Execute)));

            // Expects the dialog window as the parameter. Setting DialogResult on a window opened
            // with ShowDialog closes it and hands true back to the caller.
            Window window = obj as Window;
            window.DialogResult = true;
        }


        // Cancel command
        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
            }
        }

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(HubsBrowserViewModel), nameof(CancelCommand_Execute)));

            Window window = obj as Window;
            // Closes the dialog and hands false back to the ShowDialog caller.
            window.DialogResult = false;
        }


        // Create folder command
        public ICommand CreateNewFolderCommand
        {
            get
            {
                return new RelayCommand(CreateNewFolderCommand_Execute, CreateNewFolderCommand_CanExecute);
            }
        }

        /// <summary>
        /// Needs a current token and a selected folder. Whenever it passes it also clears
        /// ErrorMessage, so an old message disappears once the command becomes available again.
        /// </summary>
        private bool CreateNewFolderCommand_CanExecute(object obj)
        {
            // On failure IsNotAuthorized also fills ErrorMessage, which the view can show.
            if (IsNotAuthorized())
                return false;

            if (SelFolder == null)
                return false;

            ErrorMessage = "";
            return true;
        }

        private void CreateNewFolderCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(HubsBrowserViewModel), nameof(CreateNewFolderCommand_Execute)));

            // The new folder is created inside SelFolder, and then the folder's children are
            // reloaded so it appears. A cancelled dialog does nothing. A blank or whitespace-only
            // name only shows a warning.
            CreateFolderDialog folderDialog = new CreateFolderDialog();
            if (folderDialog.ShowDialog() == true)
            {
                string folderName = folderDialog.FolderNameTextBox.Text.Trim();
                if (!string.IsNullOrEmpty(folderName))
                {
                    APSFolder folder = APSTools.CreateAPSFolder(SelFolder.HubId, SelFolder.ProjectId, SelFolder.Id, folderName);
                    // A null result means creation did not succeed. No reload happens, and any
                    // recorded error is left for ShowErrorMessage below.
                    if (folder != null)
                        GetSubItemsCommand.Execute(null);
                }
                else
                {
                    MessageBox.Show("Folder creation canceled or folder name is empty.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                }

                // Runs after both branches so any error APSTools recorded during creation or the
                // reload is shown.
                APSTools.ShowErrorMessage();
            }
        }


        // Get Sub Items command
        public ICommand GetSubItemsCommand
        {
            get
            {
                return new RelayCommand(GetSubItemsCommand_Execute, GetSubItemsCommand_CanExecute);
            }
        }

        private bool GetSubItemsCommand_CanExecute(object obj)
        {
            return true;
        }

        private void GetSubItemsCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(HubsBrowserViewModel), nameof(GetSubItemsCommand_Execute)));

            // The token is renewed before the early return, so this runs even when nothing is
            // selected.
            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            if (SelHub == null && SelProject == null && SelFolder == null)
                return;

            //Get Sub Items
            if (SelHub != null)
            {
                //Get Projects
                List<APSProject> projects = APSTools.GetAPSProjects(SelHub.Id)
                                                                    .OrderBy(p => p.Name)
                                                                    .ToList();
                // The three selections are handled independently, so one call can refresh a hub, a
                // project and a folder together. An empty result keeps the previous Projects
                // collection.
                if (projects != null && projects.Any())
                    SelHub.Projects = new ObservableCollection<APSProject>(projects);
            }

            if (SelProject != null)
            {
                //Get Folders
                List<APSFolder> folders = APSTools.GetProjectTopAPSFolders(SelProject.HubId, SelProject.Id);
                // Likewise, an empty or null result keeps the project's existing Folders.
                if (folders != null && folders.Any())
                    SelProject.Folders = new ObservableCollection<APSFolder>(folders);
            }

            if (SelFolder != null)
            {
                //Get Sub Folders                
                List<APSFolder> subFolders = APSTools.GetAPSFolders(SelFolder.HubId, SelFolder.ProjectId, SelFolder.Id);
                // SubFoldersAndItems is replaced with the subfolders when they exist; with none and
                // items shown, it is replaced with an empty collection before items are added.
                if (subFolders != null && subFolders.Any())
                    SelFolder.SubFoldersAndItems = new ObservableCollection<IHubsBrowserItem>(subFolders);
                else if (IsShowItem)
                    SelFolder.SubFoldersAndItems = new ObservableCollection<IHubsBrowserItem>();

                //Get Sub Items
                if (IsShowItem)
                {
                    // Items are appended after any subfolders. When there are no subfolders, the
                    // collection was emptied above first.
                    List<APSItem> subItems = APSTools.GetAPSItems(SelFolder.ProjectId, SelFolder.Id);
                    if (subItems != null && subItems.Any())
                    {
                        // With a filter other than All, the fetched items whose FileExtension
                        // differs are removed before they are added.
                        if (FilterItemType != APSFileType.All)
                            subItems.RemoveAll(item => item.FileExtension != FilterItemType);

                        foreach (APSItem item in subItems)
                            SelFolder.SubFoldersAndItems.Add(item);
                    }
                }
            }

            // Shows any error APSTools recorded during the calls above.
            APSTools.ShowErrorMessage();
        }


        // Sort Projects command        
        public ICommand SortProjectsCommand
        {
            get
            {
                return new RelayCommand(SortProjectsCommand_Execute, SortProjectsCommand_CanExecute);
            }
        }

        private bool SortProjectsCommand_CanExecute(object obj)
        {
            if (SelHub == null)
                return false;

            // The command requires a selected hub whose projects are already loaded, with at least
            // one entry.
            if (SelHub.Projects.Count < 1)
                return false;

            return true;
        }

        private void SortProjectsCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(HubsBrowserViewModel), nameof(SortProjectsCommand_Execute)));

            //Get Projects
            List<APSProject> projects = APSTools.GetAPSProjects(SelHub.Id)
                                                                .OrderBy(p => p.Name)
                                                                .ToList();
            // Projects are fetched again and sorted by name, so each search starts from the full
            // list rather than a previously narrowed one.
            if (projects != null && projects.Any())
                SelHub.Projects = new ObservableCollection<APSProject>(projects);

            // With search text, the fresh list is narrowed in place to names containing the text,
            // case-insensitive; for example "bri" matches "GarbeRen Tower". Empty text keeps the
            // full list.
            if (!string.IsNullOrEmpty(SearchText))
            {
                // The filtered copy is built before Clear, since clearing first would leave
                // nothing to filter. The same collection is then refilled, so bindings to it see
                // the change.
                var order = SelHub.Projects
                                                    .Where(s => s.Name.ToLower().Contains(SearchText.ToLower()))
                                                    .OrderBy(s => s.Name)
                                                    .ToList();

                SelHub.Projects.Clear();

                foreach (APSProject eachProject in order)
                    SelHub.Projects.Add(eachProject);
            }
        }

        // Is not authorized
        private bool IsNotAuthorized()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(HubsBrowserViewModel), nameof(IsNotAuthorized)));

            // Reads the shared static current token, not _tokenHandler. With no token it also sets
            // ErrorMessage for the view.
            if (TokenHandler.CurrentToken == null)
            {
                ErrorMessage = "Verify Authentication and try again.";
                return true;
            }
            else
            {
                return false;
            }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Uses the given hub list as it is, without sorting, and IsShowItem stays false. The
        /// chained constructor runs first and sets _tokenHandler.
        /// </summary>
        public HubsBrowserViewModel(List<APSHub> hubs,  TokenHandler tokenHandler = null) : this(tokenHandler)
        {
            // Initialize
            Hubs = new ObservableCollection<APSHub>(hubs);
            APSUserInformation = APSTools.GetUserInformation();
            FilterItemType = APSFileType.All;
        }

        public HubsBrowserViewModel(bool isShowItem = false, TokenHandler tokenHandler = null) : this(tokenHandler)
        {
            // Initialize
            List<APSHub> hubs = APSTools.GetAPSHubs()?
                                                    .OrderBy(h => h.Name)
                                                    .ToList();
            // When fetching fails, the error is shown and construction ends with Hubs, the user
            // information and the filter left unset.
            if (hubs == null)
            {
                APSTools.ShowErrorMessage();
                return;
            }
            // An empty hub list only triggers a warning, and the browser still opens with no hubs.
            if (!hubs.Any())
                APSTools.ShowErrorWhenThereIsNoHubs();

            Hubs = new ObservableCollection<APSHub>(hubs);
            APSUserInformation = APSTools.GetUserInformation();
            FilterItemType = APSFileType.All;
            IsShowItem = isShowItem;
        }

        public HubsBrowserViewModel(TokenHandler tokenHandler)
        {
            //If no reference to Authentication or token passed create new one
            _tokenHandler = new TokenHandler(null);            
            // A handler passed in replaces the fresh one created just above.
            if (tokenHandler != null)
                _tokenHandler = tokenHandler;
        }        
        #endregion
    }
}
