/*
 * Drives a hub browser dialog that walks hubs, projects, folders and, optionally, files from the
 * platform services through APSTools. The current selections live in SelHub, SelProject and
 * SelFolder. GetSubItemsCommand loads children for each of those that is set and stores them on
 * the selected objects, so contents are filled in on demand. OKCommand and CancelCommand close the
 * window passed as their parameter by setting DialogResult; OK is enabled only once a file (in
 * file mode) or a folder is selected. Folder creation, project sorting and search reuse the same
 * selections, and every constructor chains to the one that sets up the TokenHandler.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit.ViewModels
{
    public class HubsBrowserViewModel : DependencyObject
    {
        /// <summary>
        /// Used by GetSubItemsCommand to refresh an inactive token before loading; it is never null
        /// after construction, because every constructor chains to the one that assigns it.
        /// </summary>
        private TokenHandler _tokenHandler;

        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(HubsBrowserViewModel));
        public static readonly DependencyProperty APSUserInformationProperty = DependencyProperty.Register("APSUserInformation", typeof(string), typeof(HubsBrowserViewModel));

        public static DependencyProperty HubsProperty = DependencyProperty.Register("Hubs", typeof(ObservableCollection<APSHub>), typeof(HubsBrowserViewModel));
        public static DependencyProperty SelHubProperty = DependencyProperty.Register("SelHub", typeof(APSHub), typeof(HubsBrowserViewModel));
        public static DependencyProperty SelProjectProperty = DependencyProperty.Register("SelProject", typeof(APSProject), typeof(HubsBrowserViewModel));
        public static DependencyProperty SelFolderProperty = DependencyProperty.Register("SelFolder", typeof(APSFolder), typeof(HubsBrowserViewModel));
        public static DependencyProperty SelItemProperty = DependencyProperty.Register("SelItem", typeof(APSItem), typeof(HubsBrowserViewModel));

        /// <summary>
        /// False means the user picks a folder and true means a file; the flag changes OK's enable
        /// rule and whether GetSubItemsCommand lists files.
        /// </summary>
        public static readonly DependencyProperty IsShowItemProperty = DependencyProperty.Register("IsShowItem", typeof(bool), typeof(HubsBrowserViewModel));
        /// <summary>
        /// APSFileType.All turns filtering off; any other value keeps only files whose
        /// FileExtension equals it.
        /// </summary>
        public static readonly DependencyProperty FilterItemTypeProperty = DependencyProperty.Register("FilterItemType", typeof(APSFileType), typeof(HubsBrowserViewModel));

        public static DependencyProperty SelFoldersProperty = DependencyProperty.Register("SelFolders", typeof(List<APSFolder>), typeof(HubsBrowserViewModel));

        /// <summary>
        /// Defaults to empty, so SortProjectsCommand skips filtering until some text is entered.
        /// </summary>
        public static readonly DependencyProperty SearchTextProperty = DependencyProperty.Register("SearchText", typeof(string), typeof(HubsBrowserViewModel), new PropertyMetadata(string.Empty));

        public string ErrorMessage { get => (string)GetValue(ErrorMessageProperty); set => SetValue(ErrorMessageProperty, value); }
        public string APSUserInformation { get => (string)GetValue(APSUserInformationProperty); set => SetValue(APSUserInformationProperty, value); }
        public ObservableCollection<APSHub> Hubs { get => (ObservableCollection<APSHub>)GetValue(HubsProperty); set => SetValue(HubsProperty, value); }

        public APSHub SelHub { get => (APSHub)GetValue(SelHubProperty); set => SetValue(SelHubProperty, value); }
        public APSProject SelProject { get => (APSProject)GetValue(SelProjectProperty); set => SetValue(SelProjectProperty, value); }
        public APSFolder SelFolder { get => (APSFolder)GetValue(SelFolderProperty); set => SetValue(SelFolderProperty, value); }
        public APSItem SelItem { get => (APSItem)GetValue(SelItemProperty); set => SetValue(SelItemProperty, value); }

        public bool IsShowItem { get => (bool)GetValue(IsShowItemProperty); set => SetValue(IsShowItemProperty, value); }
        public APSFileType FilterItemType { get => (APSFileType)GetValue(FilterItemTypeProperty); set => SetValue(FilterItemTypeProperty, value); }
        public List<APSFolder> SelFolders { get => (List<APSFolder>)GetValue(SelFoldersProperty); set => SetValue(SelFoldersProperty, value); }

        public string SearchText { get => (string)GetValue(SearchTextProperty); set => SetValue(SearchTextProperty, value); }

        #region COMMANDS ----------------------------------------------------------
        /// <summary>
        /// Each access builds a new RelayCommand; the parameter must be the dialog Window, because
        /// Execute casts it.
        /// </summary>
        public ICommand OKCommand => new RelayCommand(OKCommand_Execute, OKCommand_CanExecute);
        private bool OKCommand_CanExecute(object obj)
        {
            // In file mode a selected file is required, and in folder mode a selected folder; the
            // other selection is not checked.
            if (IsShowItem && SelItem is null) return false;
            if (!IsShowItem && SelFolder is null) return false;

            return true;
        }
        private void OKCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(HubsBrowserViewModel)}.{nameof(OKCommand_Execute)}");

            Window window = (Window)obj;
            // Setting DialogResult on a window shown with ShowDialog closes it and hands true back
            // to the caller.
            window.DialogResult = true;
        }

        public ICommand CancelCommand => new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
        private bool CancelCommand_CanExecute(object obj) => true;
        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(HubsBrowserViewModel)}.{nameof(CancelCommand_Execute)}");

            Window window = (Window)obj;
            window.DialogResult = false;
        }

        public ICommand CreateNewFolderCommand => new RelayCommand(CreateNewFolderCommand_Execute, CreateNewFolderCommand_CanExecute);
        private bool CreateNewFolderCommand_CanExecute(object obj)
        {
            // Requires a current token and a parent folder; passing both checks also clears any
            // earlier ErrorMessage, so CanExecute has a visible side effect.
            if (IsNotAuthorized()) return false;

            if (SelFolder is null) return false;

            ErrorMessage = "";
            return true;
        }
        private void CreateNewFolderCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(HubsBrowserViewModel)}.{nameof(CreateNewFolderCommand_Execute)}");

            CreateFolderDialog createFolderDialog = new CreateFolderDialog();
            var result = createFolderDialog.ShowDialog();
            if (result == true)
            {
                // The name is trimmed, so input made only of whitespace counts as empty and takes
                // the warning branch.
                var newFolderName = createFolderDialog.FolderNameTextBox.Text.Trim();
                if (!string.IsNullOrEmpty(newFolderName))
                {
                    // The new folder is created under SelFolder using its hub and project ids; on
                    // success GetSubItemsCommand reloads SelFolder so the new folder appears.
                    var newAPSFolder = APSTools.CreateAPSFolder(SelFolder.HubId, SelFolder.ProjectId, SelFolder.Id, newFolderName);
                    if (newAPSFolder != null)
                        GetSubItemsCommand.Execute(null);
                }
                else
                {
                    MessageBox.Show("Folder creation canceled or folder name is empty.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                }
                // Called whenever the dialog was confirmed, whichever branch ran above.
                APSTools.ShowErrorMessage();
            }
        }

        public ICommand GetSubItemsCommand => new RelayCommand(GetSubItemsCommand_Execute, GetSubItemsCommand_CanExecute);
        private bool GetSubItemsCommand_CanExecute(object obj) => true;
        private void GetSubItemsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(HubsBrowserViewModel)}.{nameof(GetSubItemsCommand_Execute)}");

            // Refreshing first means the requests below run with an active token.
            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            // With nothing selected, there is nothing to expand.
            if (SelHub is null && SelProject is null && SelFolder is null) return;

            // The three blocks are independent: every non-null selection is reloaded, so a hub,
            // project and folder selected together each get their children in one run.
            if (SelHub != null)
            {
                var projectResponses = APSTools.GetAPSProjects(SelHub.Id);
                var projects = projectResponses?.OrderBy(p => p.Name)?.ToList();
                // An empty or null result leaves the existing Projects collection untouched
                // instead of clearing it; project folders below follow the same rule.
                if (projects is not null && projects.Any())
                    SelHub.Projects = new ObservableCollection<APSProject>(projects);
            }
            if (SelProject != null)
            {
                var folders = APSTools.GetProjectTopAPSFolders(SelProject.HubId, SelProject.Id);
                if (folders is not null && folders.Any())
                    SelProject.Folders = new ObservableCollection<APSFolder>(folders);
            }
            if (SelFolder != null)
            {
                var subFolders = APSTools.GetAPSFolders(SelFolder.HubId, SelFolder.ProjectId, SelFolder.Id);
                // Subfolders replace the folder's contents. When there are none, file mode resets
                // to an empty collection so files can be appended, while folder mode keeps the
                // earlier contents.
                if (subFolders is not null && subFolders.Any())
                    SelFolder.SubFoldersAndItems = new ObservableCollection<IHubsBrowserItem>(subFolders);
                else if (IsShowItem)
                    SelFolder.SubFoldersAndItems = new ObservableCollection<IHubsBrowserItem>();

                if (IsShowItem)
                {
                    var items = APSTools.GetAPSItems(SelFolder.ProjectId, SelFolder.Id);
                    if (items is not null && items.Any())
                    {
                        // With FilterItemType set to a single file type, items with every other
                        // extension are removed before display; All keeps the whole list.
                        if (FilterItemType != APSFileType.All)
                            items.RemoveAll(item => item.FileExtension != FilterItemType);

                        // Files are appended after the subfolders, so folders are listed first.
                        foreach (var item in items)
                            SelFolder.SubFoldersAndItems.Add(item);
                    }
                }
            }

            APSTools.ShowErrorMessage();
        }

        public ICommand SortProjectsCommand => new RelayCommand(SortProjectsCommand_Execute, SortProjectsCommand_CanExecute);
        private bool SortProjectsCommand_CanExecute(object obj)
        {
            // Disabled when there is no hub or its project list is empty.
            if (SelHub is null) return false;
            if (SelHub.Projects.Count < 1) return false;

            return true;
        }
        private void SortProjectsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(HubsBrowserViewModel)}.{nameof(SortProjectsCommand_Execute)}");

            // Projects are fetched again and sorted by name, so the filter below starts from the
            // full list rather than from a previous search result.
            var projectResponses = APSTools.GetAPSProjects(SelHub.Id);
            var projects = projectResponses?.OrderBy(p => p.Name)?.ToList();
            if (projects is not null && projects.Any())
                SelHub.Projects = new ObservableCollection<APSProject>(projects);

            // Filtering is case-insensitive substring matching, so SearchText tower keeps a
            // project named North Tower; the collection is cleared and refilled in place.
            if (SearchText != "")
            {
                var filterResult = SelHub.Projects.Where(s => s.Name.ToLower().Contains(SearchText.ToLower())).OrderBy(s => s.Name).ToList();
                SelHub.Projects.Clear();
                foreach (var item in filterResult)
                    SelHub.Projects.Add(item);
            }
        }
        #endregion ------------------------------------------------------------------

        private bool IsNotAuthorized()
        {
            Logger.LogDebug($"{nameof(HubsBrowserViewModel)}.{nameof(IsNotAuthorized)}");

            // Checks only that the static current token exists, not whether it is still active; on
            // failure, the message is set for the view to show.
            if (TokenHandler.CurrentToken == null)
            {
                ErrorMessage = "Verify Authentication and try again.";
                return true;
            }
            return false;
        }

        #region CONSTRUCTORS ------------------------------------------------------
        /// <summary>
        /// Uses hubs supplied by the caller without fetching them; IsShowItem keeps its default of
        /// false here.
        /// </summary>
        public HubsBrowserViewModel(List<APSHub> hubs, TokenHandler tokenHandler = null) : this(tokenHandler)
        {
            Hubs = new ObservableCollection<APSHub>(hubs);
            APSUserInformation = APSTools.GetUserInformation();
            FilterItemType = APSFileType.All;
        }

        public HubsBrowserViewModel(bool isShowItem = false, TokenHandler tokenHandler = null) : this(tokenHandler)
        {
            // Hubs are fetched and sorted by name; a null result is treated as a failed request.
            var hubs = APSTools.GetAPSHubs()?.OrderBy(h => h.Name)?.ToList();
            if (hubs == null)
            {
                // Returns early, leaving Hubs null and FilterItemType and IsShowItem at their
                // defaults.
                APSTools.ShowErrorMessage();
                return;
            }
            else if (!hubs.Any())           // When the hubs result is empty show an error message.
            {
                // An empty list is reported, but construction continues with an empty Hubs
                // collection.
                APSTools.ShowErrorWhenThereIsNoHubs();
            }

            Hubs = new ObservableCollection<APSHub>(hubs);
            APSUserInformation = APSTools.GetUserInformation();
            FilterItemType = APSFileType.All;
            IsShowItem = isShowItem;
        }

        public HubsBrowserViewModel(TokenHandler tokenHandler)
        {
            // A fresh handler is created first and then replaced by the caller's handler when one
            // is given, so _tokenHandler is never null.
            _tokenHandler = new TokenHandler();
            if (tokenHandler != null)
                _tokenHandler = tokenHandler;
        }
        #endregion ----------------------------------------------------------------
    }
}
