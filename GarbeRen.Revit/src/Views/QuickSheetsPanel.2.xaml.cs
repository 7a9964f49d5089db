using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Views
{
    public partial class QuickSheetsPanel : Page, IDockablePaneProvider
    {
        //EXTERNAL EVENT

        public QuickSheetsHandler m_Handler;
        /// <summary>
        /// m_Handler and m_ExEvent must be set before any command or a DocPath change runs, since
        /// every request goes through them and nothing here checks them for null.
        /// </summary>
        public ExternalEvent m_ExEvent;

        /// <summary>
        /// Revit calls this when the pane is registered; the page itself becomes the pane content
        /// and docks on the right the first time it is shown.
        /// </summary>
        public void SetupDockablePane(DockablePaneProviderData data)
        {
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(SetupDockablePane)}");

            data.FrameworkElement = this;
            data.InitialState = new DockablePaneState()
            {
                DockPosition = DockPosition.Right
            };
        }

        /// <summary>
        /// Set to true whenever a request is raised so the UI can show it is busy; nothing in this
        /// class clears it, so the handler side is expected to reset it.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty =
            DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(QuickSheetsPanel));

        public bool WaitingForRevit
        {
            get { return (bool)GetValue(WaitingForRevitProperty); }
            set { SetValue(WaitingForRevitProperty, value); }
        }

        public static readonly DependencyProperty lspecFileProperty =
            DependencyProperty.Register("lspecFile", typeof(string), typeof(QuickSheetsPanel));

        public string lspecFile
        {
            get { return (string)GetValue(lspecFileProperty); }
            set { SetValue(lspecFileProperty, value); }
        }

        /// <summary>
        /// Changing the document path triggers a full refresh through OnDocPathChanged, so setting
        /// DocPath to the same value again does not refresh, because WPF skips the callback when
        /// the value is unchanged.
        /// </summary>
        public static readonly System.Windows.DependencyProperty DocPathProperty =
            System.Windows.DependencyProperty.Register(
                                "DocPath",
                                typeof(string),
                                typeof(QuickSheetsPanel),
                                new System.Windows.FrameworkPropertyMetadata(
                                            new System.Windows.PropertyChangedCallback(OnDocPathChanged)));

        public string DocPath
        {
            get
            {
                return (string)GetValue(DocPathProperty);
            }
            set
            {
                SetValue(DocPathProperty, value);
            }
        }

        /// <summary>
        /// Runs on every real change of DocPath, including the first time it is set, and raises a
        /// refresh request for the new document.
        /// </summary>
        private static void OnDocPathChanged(
            System.Windows.DependencyObject d,
            System.Windows.DependencyPropertyChangedEventArgs e)
        {
            var quickSheetsPanel = (QuickSheetsPanel)d;
            quickSheetsPanel.RefreshAll();
        }

        public static readonly DependencyProperty OptSetsProperty =
            DependencyProperty.Register("OptSets", typeof(ObservableCollection<OptSet>), typeof(QuickSheetsPanel));

        public ObservableCollection<OptSet> OptSets
        {
            get { return (ObservableCollection<OptSet>)GetValue(OptSetsProperty); }
            set { SetValue(OptSetsProperty, value); }
        }

        public static readonly DependencyProperty MasterSetSheetsProperty =
            DependencyProperty.Register("MasterSetSheets", typeof(ObservableCollection<ViewSheetModel>), typeof(QuickSheetsPanel));

        public ObservableCollection<ViewSheetModel> MasterSetSheets
        {
            get { return (ObservableCollection<ViewSheetModel>)GetValue(MasterSetSheetsProperty); }
            set { SetValue(MasterSetSheetsProperty, value); }
        }
        public static readonly DependencyProperty SheetGroupsProperty =
            DependencyProperty.Register("SheetGroups", typeof(ObservableCollection<SheetSortGroup>), typeof(QuickSheetsPanel));

        public ObservableCollection<SheetSortGroup> SheetGroups
        {
            get { return (ObservableCollection<SheetSortGroup>)GetValue(SheetGroupsProperty); }
            set { SetValue(SheetGroupsProperty, value); }
        }

        /// <summary>
        /// The handler reads the panel and request when Revit later runs the external event, so
        /// both must be set before Raise; a second request raised before that run overwrites the
        /// first one.
        /// </summary>
        public void RefreshAll()
        {
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(RefreshAll)}");
            this.WaitingForRevit = true;
            this.m_Handler.vQuickSheets = this;
            this.m_Handler.request = QuickSheetsRequest.RefreshAll;
            this.m_ExEvent.Raise();
        }

        /// <summary>
        /// The collections are created before DataContext is set so the tree binds to empty,
        /// non-null lists; the panel is its own data source for SheetGroups.
        /// </summary>
        public QuickSheetsPanel()
        {
            InitializeComponent();

            this.OptSets = new ObservableCollection<OptSet>();
            this.MasterSetSheets = new ObservableCollection<ViewSheetModel>();
            this.SheetGroups = new ObservableCollection<SheetSortGroup>();

            this.DataContext = this;
        }

        /// <summary>
        /// Only a sheet node opens; a double-click on a sort or subsort group does nothing here and
        /// leaves its normal expand or collapse behaviour.
        /// </summary>
        private void tvSheets_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(tvSheets_MouseDoubleClick)}");

            if (((TreeView)sender).SelectedItem is ViewSheetModel viewSheetModel) 
                OpenSheet();
        }

        /// <summary>
        /// Raise is wrapped so a failure to queue the request is logged as a warning instead of
        /// reaching the UI event handler; the other commands have no such guard.
        /// </summary>
        private void OpenSheet()
        {
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(OpenSheet)}");

            // The sheet to open is not passed along; the handler is given the panel and is
            // expected to read the current tree selection itself.
            try
            {
                this.m_Handler.vQuickSheets = this;
                this.m_Handler.request = QuickSheetsRequest.OpenSheet;
                this.m_ExEvent.Raise();
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }
        #region OpenSheetCommand

        /// <summary>
        /// Gets the command for open view.
        /// </summary>
        public ICommand OpenSheetCommand
        {
            // A new RelayCommand is built on each get, so bindings that read the property again
            // receive a different instance.
            get
            {
                // define the command Execute and CanExecute delegates
                var commandExecute = new Action<object>(OpenSheetCommand_Execute);
                var commandCanExecute = new Predicate<object>(this.OpenSheetCommand_CanExecute);

                // create the relay command
                return new RelayCommand(commandExecute, commandCanExecute);
            }
        }

        /// <summary>
        /// CanExecute delegate for OpenSheet command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        /// <returns>
        /// <c>true</c> if this ICommand can be executed; otherwise, <c>false</c>.
        /// </returns>
        private bool OpenSheetCommand_CanExecute(object obj)
        {
            // Enabled only when a sheet leaf is selected, not a group node or nothing.
            if (tvSheets.SelectedItem is ViewSheetModel viewSheetModel) return true;
            return false;
        }

        /// <summary>
        /// Execute delegate for OpenSheet view.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        private void OpenSheetCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(OpenSheetCommand_Execute)}");

            this.OpenSheet();
        }
        #endregion

        #region RefreshSheetsCommand

        /// <summary>
        /// Gets the command for RefreshSheets.
        /// </summary>
        public ICommand RefreshSheetsCommand
        {
            get
            {
                // define the command Execute and CanExecute delegates
                var commandExecute = new Action<object>(RefreshSheetsCommand_Execute);
                var commandCanExecute = new Predicate<object>(this.RefreshSheetsCommand_CanExecute);

                // create the relay command
                return new RelayCommand(commandExecute, commandCanExecute);
            }
        }

        /// <summary>
        /// CanExecute delegate for RefreshSheets command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        /// <returns>
        /// <c>true</c> if this ICommand can be executed; otherwise, <c>false</c>.
        /// </returns>
        private bool RefreshSheetsCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Execute delegate for RefreshSheets command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        private void RefreshSheetsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(RefreshSheetsCommand_Execute)}");

            this.RefreshAll();
        }
        #endregion

        #region CloneSheetCommand

        /// <summary>
        /// Gets the command for CloneSheet.
        /// </summary>
        public ICommand CloneSheetCommand
        {
            get
            {
                // define the command Execute and CanExecute delegates
                var commandExecute = new Action<object>(CloneSheetCommand_Execute);
                var commandCanExecute = new Predicate<object>(this.CloneSheetCommand_CanExecute);

                // create the relay command
                return new RelayCommand(commandExecute, commandCanExecute);
            }
        }

        /// <summary>
        /// CanExecute delegate for CloneSheet command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        /// <returns>
        /// <c>true</c> if this ICommand can be executed; otherwise, <c>false</c>.
        /// </returns>
        private bool CloneSheetCommand_CanExecute(object obj)
        {
            if (tvSheets.SelectedItem is ViewSheetModel viewSheetModel) return true;
            return false;
        }

        /// <summary>
        /// Execute delegate for CloneSheet command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        private void CloneSheetCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(CloneSheetCommand_Execute)}");

            // As with refresh, the selected sheet is not passed; the handler reads it from the
            // panel when the event runs.
            this.m_Handler.vQuickSheets = this;
            this.m_Handler.request = QuickSheetsRequest.CloneSheet;
            this.m_ExEvent.Raise();
        }
        #endregion

        #region EditSheetCommand

        /// <summary>
        /// Gets the command for EditSheet.
        /// </summary>
        public ICommand EditSheetCommand
        {
            get
            {
                // define the command Execute and CanExecute delegates
                var commandExecute = new Action<object>(EditSheetCommand_Execute);
                var commandCanExecute = new Predicate<object>(this.EditSheetCommand_CanExecute);

                // create the relay command
                return new RelayCommand(commandExecute, commandCanExecute);
            }
        }

        /// <summary>
        /// CanExecute delegate for EditSheet command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        /// <returns>
        /// <c>true</c> if this ICommand can be executed; otherwise, <c>false</c>.
        /// </returns>
        private bool EditSheetCommand_CanExecute(object obj)
        {
            if (tvSheets.SelectedItem is ViewSheetModel viewSheetModel) return true;
            return false;
        }

        /// <summary>
        /// Execute delegate for EditSheet command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        private void EditSheetCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(EditSheetCommand_Execute)}");

            this.m_Handler.vQuickSheets = this;
            this.m_Handler.request = QuickSheetsRequest.EditSheet;
            this.m_ExEvent.Raise();
        }
        #endregion

        #region DeleteSheetCommand

        /// <summary>
        /// Gets the command for DeleteSheet.
        /// </summary>
        public ICommand DeleteSheetCommand
        {
            get
            {
                // define the command Execute and CanExecute delegates
                var commandExecute = new Action<object>(DeleteSheetCommand_Execute);
                var commandCanExecute = new Predicate<object>(this.DeleteSheetCommand_CanExecute);

                // create the relay command
                return new RelayCommand(commandExecute, commandCanExecute);
            }
        }

        /// <summary>
        /// CanExecute delegate for DeleteSheet command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        /// <returns>
        /// <c>true</c> if this ICommand can be executed; otherwise, <c>false</c>.
        /// </returns>
        private bool DeleteSheetCommand_CanExecute(object obj)
        {
            if (tvSheets.SelectedItem is ViewSheetModel viewSheetModel) return true;
            return false;
        }

        /// <summary>
        /// Execute delegate for DeleteSheet command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        private void DeleteSheetCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(DeleteSheetCommand_Execute)}");

            // No confirmation is asked here before the delete request is queued.
            this.m_Handler.vQuickSheets = this;
            this.m_Handler.request = QuickSheetsRequest.DeleteSheet;
            this.m_ExEvent.Raise();
        }
        #endregion

        #region InsertViewsCommand

        /// <summary>
        /// Gets the command for InsertViews.
        /// </summary>
        public ICommand InsertViewsCommand
        {
            get
            {
                // define the command Execute and CanExecute delegates
                var commandExecute = new Action<object>(InsertViewsCommand_Execute);
                var commandCanExecute = new Predicate<object>(this.InsertViewsCommand_CanExecute);

                // create the relay command
                return new RelayCommand(commandExecute, commandCanExecute);
            }
        }

        /// <summary>
        /// CanExecute delegate for InsertViews command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        /// <returns>
        /// <c>true</c> if this ICommand can be executed; otherwise, <c>false</c>.
        /// </returns>
        private bool InsertViewsCommand_CanExecute(object obj)
        {
            // Always enabled; inserting views does not depend on the tree selection.
            return true;
        }

        /// <summary>
        /// Execute delegate for InsertViews command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        private void InsertViewsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(InsertViewsCommand_Execute)}");

            this.m_Handler.vQuickSheets = this;
            this.m_Handler.request = QuickSheetsRequest.InsertView;
            this.m_ExEvent.Raise();
        }
        #endregion

        #region PurgeViewsCommand

        /// <summary>
        /// Gets the command for PurgeViews.
        /// </summary>
        public ICommand PurgeViewsCommand
        {
            get
            {
                // define the command Execute and CanExecute delegates
                var commandExecute = new Action<object>(PurgeViewsCommand_Execute);
                var commandCanExecute = new Predicate<object>(this.PurgeViewsCommand_CanExecute);

                // create the relay command
                return new RelayCommand(commandExecute, commandCanExecute);
            }
        }

        /// <summary>
        /// CanExecute delegate for PurgeViews command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        /// <returns>
        /// <c>true</c> if this ICommand can be executed; otherwise, <c>false</c>.
        /// </returns>
        private bool PurgeViewsCommand_CanExecute(object obj)
        {
            // Always enabled, even when no sheet is selected.
            return true;
        }

        /// <summary>
        /// Execute delegate for PurgeViews command.
        /// </summary>
        /// <param name="obj">The command parameter.</param>
        private void PurgeViewsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(PurgeViewsCommand_Execute)}");

            this.m_Handler.vQuickSheets = this;
            this.m_Handler.request = QuickSheetsRequest.PurgeViews;
            this.m_ExEvent.Raise();
        }
        #endregion

        #region ExpandAllSheetsCommand

        /// <summary>
        /// Gets the command for ExpandAllSheets.
        /// </summary>
        public ICommand ExpandAllSheetsCommand
        {
            get
            {
                // define the command Execute and CanExecute delegates using lambda expressions
                var commandExecute = new Action<object>(a => ExpandAllSheetsCommand_Execute());
                var commandCanExecute = new Predicate<object>(a => ExpandAllSheetsCommand_CanExecute());

                // create the relay command
                return new RelayCommand(commandExecute, commandCanExecute);
            }
        }

        /// <summary>
        /// CanExecute delegate for ExpandAllSheets command.
        /// </summary>
        /// <returns>
        /// <c>true</c> if this ICommand can be executed; otherwise, <c>false</c>.
        /// </returns>
        private bool ExpandAllSheetsCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// Execute delegate for ExpandAllSheets command.
        /// </summary>
        private void ExpandAllSheetsCommand_Execute()
        {
            // Walks all three levels and sets each flag; a TreeViewItem follows only through the
            // two-way IsExpanded binding, so items whose containers are not generated pick the
            // state up when they appear.
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(ExpandAllSheetsCommand_Execute)}");

            foreach (SheetSortGroup sheetSortGroup in SheetGroups)
            {
                sheetSortGroup.IsExpanded = true;
                foreach (SheetSubsortGroup sheetSubsortGroup in sheetSortGroup.SheetSubsorts)
                {
                    sheetSubsortGroup.IsExpanded = true;
                    foreach (ViewSheetModel viewSheet in sheetSubsortGroup.Sheets)
                        viewSheet.IsExpanded = true;
                }
            }
        }
        #endregion

        #region CollapseAllSheetsCommand

        /// <summary>
        /// Gets the command for CollapseAllSheets.
        /// </summary>
        public ICommand CollapseAllSheetsCommand
        {
            get
            {
                // define the command Execute and CanExecute delegates using lambda expressions
                var commandExecute = new Action<object>(a => CollapseAllSheetsCommand_Execute());
                var commandCanExecute = new Predicate<object>(a => CollapseAllSheetsCommand_CanExecute());

                // create the relay command
                return new RelayCommand(commandExecute, commandCanExecute);
            }
        }

        /// <summary>
        /// CanExecute delegate for CollapseAllSheets command.
        /// </summary>
        /// <returns>
        /// <c>true</c> if this ICommand can be executed; otherwise, <c>false</c>.
        /// </returns>
        private bool CollapseAllSheetsCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// Execute delegate for CollapseAllSheets command.
        /// </summary>
        private void CollapseAllSheetsCommand_Execute()
        {
            // Sheet leaves have no children in the tree, so their IsExpanded value only matters to
            // any other binding that reads it.
            Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(CollapseAllSheetsCommand_Execute)}");

            foreach (SheetSortGroup sheetSortGroup in SheetGroups)
            {
                sheetSortGroup.IsExpanded = false;
                foreach (SheetSubsortGroup sheetSubsortGroup in sheetSortGroup.SheetSubsorts)
                {
                    sheetSubsortGroup.IsExpanded = false;
                    foreach (ViewSheetModel viewSheet in sheetSubsortGroup.Sheets)
                        viewSheet.IsExpanded = false;
                }
            }
        }
        #endregion
    }
}
