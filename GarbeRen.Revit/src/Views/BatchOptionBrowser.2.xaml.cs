/*
 * Backs a WPF window that lists batch property options and passes each command to Revit through
 * one external event. Every command that goes ahead, and RefreshAll, writes its inputs onto the
 * shared handler and then sets WaitingForRevit and raises the event. Those inputs are this window,
 * a request kind and, where needed, an element list or the selected option's Id. Raising the event
 * only queues the work, which runs later inside Revit's API context rather than during the click.
 * Three data-grid selection handlers copy each grid's selected rows into the SelAffected,
 * SelExcluded and SelIncludedElements collections. The Select and Show commands hand those
 * collections on to the handler. While WaitingForRevit is true, the window refuses to close.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using System.Collections.ObjectModel;
using GarbeRen.Revit.Models;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for BatchOptionBrowser.xaml
    /// </summary>
    public partial class BatchOptionBrowser : Window
    {
        //
        // Public Fields
        //
        public BatchOptionBrowserHandler m_Handler;
        /// <summary>
        /// Must be assigned, together with m_Handler, by whoever creates the window. The
        /// constructor leaves both null, and every request path dereferences them without a check.
        /// The handler takes its inputs from fields set on it just before Raise, and Raise only
        /// queues it, so those fields must be written first.
        /// </summary>
        public ExternalEvent m_ExEvent;

        //
        // Public Properties
        //
        public bool WaitingForRevit
        {
            get { return (bool)GetValue(WaitingForRevitProperty); }
            set { SetValue(WaitingForRevitProperty, value); }
        }
        /// <summary>
        /// Registered without metadata, so it starts as false. It becomes true as soon as any
        /// request is raised, and Window_Closing cancels closing for as long as it stays true.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty =
            DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(global::GarbeRen.Revit.Views.BatchOptionBrowser));

        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }
        public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register("ErrorMessage", typeof(string), typeof(global::GarbeRen.Revit.Views.BatchOptionBrowser));


        public string lspecFile
        {
            get { return (string)GetValue(lspecFileProperty); }
            set { SetValue(lspecFileProperty, value); }
        }
        public static readonly DependencyProperty lspecFileProperty =
            DependencyProperty.Register("lspecFile", typeof(string), typeof(global::GarbeRen.Revit.Views.BatchOptionBrowser));


        /// <summary>
        /// Starts as an empty collection from the constructor, so bindings never see null when the
        /// window first opens.
        /// </summary>
        public ObservableCollection<BatchPropertyOpt> BatchPropertyOptions
        {
            get { return (ObservableCollection<BatchPropertyOpt>)GetValue(BatchPropertyOptionsProperty); }
            set { SetValue(BatchPropertyOptionsProperty, value); }
        }
        public static readonly DependencyProperty BatchPropertyOptionsProperty =
            DependencyProperty.Register("BatchPropertyOptions", typeof(ObservableCollection<BatchPropertyOpt>), typeof(global::GarbeRen.Revit.Views.BatchOptionBrowser));


        /// <summary>
        /// Null until a row is chosen. The Edit, Delete, Exclude, Include and both Remove commands
        /// are disabled while it is null. Delete and the four Exclude/Include commands then read it
        /// in Execute without checking it again.
        /// </summary>
        public BatchPropertyOpt SelBatchPropertyOption
        {
            get { return (BatchPropertyOpt)GetValue(SelBatchPropertyOptionProperty); }
            set { SetValue(SelBatchPropertyOptionProperty, value); }
        }
        public static readonly DependencyProperty SelBatchPropertyOptionProperty =
            DependencyProperty.Register("SelBatchPropertyOption", typeof(BatchPropertyOpt), typeof(global::GarbeRen.Revit.Views.BatchOptionBrowser));


        /// <summary>
        /// Snapshot of the rows selected in the affected-elements grid, rebuilt on each selection
        /// change. The Select and Show Affected commands are enabled only while it holds at least
        /// one element.
        /// </summary>
        public ObservableCollection<Autodesk.Revit.DB.Element> SelAffectedElements
        {
            get { return (ObservableCollection<Autodesk.Revit.DB.Element>)GetValue(SelAffectedElementsProperty); }
            set { SetValue(SelAffectedElementsProperty, value); }
        }
        public static readonly DependencyProperty SelAffectedElementsProperty =
            DependencyProperty.Register("SelAffectedElements", typeof(ObservableCollection<Autodesk.Revit.DB.Element>), typeof(global::GarbeRen.Revit.Views.BatchOptionBrowser));


        /// <summary>
        /// Same role for the excluded-elements grid and its Select and Show commands.
        /// </summary>
        public ObservableCollection<Autodesk.Revit.DB.Element> SelExcludedElements
        {
            get { return (ObservableCollection<Autodesk.Revit.DB.Element>)GetValue(SelExcludedElementsProperty); }
            set { SetValue(SelExcludedElementsProperty, value); }
        }
        public static readonly DependencyProperty SelExcludedElementsProperty =
            DependencyProperty.Register("SelExcludedElements", typeof(ObservableCollection<Autodesk.Revit.DB.Element>), typeof(global::GarbeRen.Revit.Views.BatchOptionBrowser));

        /// <summary>
        /// Same role for the included-elements grid and its Select and Show commands.
        /// </summary>
        public ObservableCollection<Autodesk.Revit.DB.Element> SelIncludedElements
        {
            get { return (ObservableCollection<Autodesk.Revit.DB.Element>)GetValue(SelIncludedElementsProperty); }
            set { SetValue(SelIncludedElementsProperty, value); }
        }
        public static readonly DependencyProperty SelIncludedElementsProperty =
            DependencyProperty.Register("SelIncludedElements", typeof(ObservableCollection<Autodesk.Revit.DB.Element>), typeof(global::GarbeRen.Revit.Views.BatchOptionBrowser));


        //
        // Public Methods
        //
        public void RefreshAll()
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(RefreshAll)}");

            // RefreshAll uses the same three steps as every command: mark the window busy, give
            // the handler this window and a request kind, then raise. The handler has only one set
            // of fields, so a second request made before the first has run overwrites the first
            // request's inputs.
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.request = BatchOptionBrowserRequest.Refresh;
            m_ExEvent.Raise();
        }

        private void dgBatchPropertyOptionAffectedElements_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(dgBatchPropertyOptionAffectedElements_SelectionChanged)}");

            // A fresh collection is assigned rather than the old one being cleared. The dependency
            // property therefore receives a new reference and raises its change notification. The
            // items added afterwards land in the collection that is already bound.
            SelAffectedElements = new ObservableCollection<Autodesk.Revit.DB.Element>();
            foreach (Autodesk.Revit.DB.Element v in dgBatchPropertyOptionAffectedElements.SelectedItems)
            {
                SelAffectedElements.Add(v);
            }
        }
        private void dgBatchPropertyOptionExcludedElements_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(dgBatchPropertyOptionExcludedElements_SelectionChanged)}");

            // Same rebuild as for the affected grid, reading the excluded grid's SelectedItems.
            SelExcludedElements = new ObservableCollection<Autodesk.Revit.DB.Element>();
            foreach (Autodesk.Revit.DB.Element v in dgBatchPropertyOptionExcludedElements.SelectedItems)
            {
                SelExcludedElements.Add(v);
            }
        }
        private void dgBatchPropertyOptionIncludedElements_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(dgBatchPropertyOptionIncludedElements_SelectionChanged)}");

            // Same rebuild again, reading the included grid's SelectedItems.
            SelIncludedElements = new ObservableCollection<Autodesk.Revit.DB.Element>();
            foreach (Autodesk.Revit.DB.Element v in dgBatchPropertyOptionIncludedElements.SelectedItems)
            {
                SelIncludedElements.Add(v);
            }
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // Closing is cancelled rather than allowed while a request is pending. This keeps open
            // the window that was handed to the handler as vBatchOptionBrowser.
            if (WaitingForRevit == true)
            {
                e.Cancel = true;
            }
        }

        //
        // Property Commands
        //
        public ICommand AddPropertyOptionCommand
        {
            get
            {
                // Each read of a command property builds a new RelayCommand around the matching
                // _Execute and _CanExecute pair. Every command below follows this same shape.
                return new RelayCommand(AddPropertyOptionCommand_Execute, AddPropertyOptionCommand_CanExecute);
            }
        }
        private bool AddPropertyOptionCommand_CanExecute(object obj)
        {
            // Adding needs no selected option, so it is always enabled.
            return true;
        }
        private void AddPropertyOptionCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(AddPropertyOptionCommand_Execute)}");

            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // No option Id or element list is passed; the request kind alone tells the handler
            // what to do.
            m_Handler.request = BatchOptionBrowserRequest.AddPropertyOption;
            m_ExEvent.Raise();
        }

        public ICommand EditPropertyOptionCommand
        {
            get
            {
                return new RelayCommand(EditPropertyOptionCommand_Execute, EditPropertyOptionCommand_CanExecute);
            }
        }
        private bool EditPropertyOptionCommand_CanExecute(object obj)
        {
            if (SelBatchPropertyOption == null) return false;

            return true;
        }
        private void EditPropertyOptionCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(EditPropertyOptionCommand_Execute)}");

            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // Unlike the Exclude and Include commands, Edit passes no option Id. Only the window
            // and the request kind reach the handler.
            m_Handler.request = BatchOptionBrowserRequest.EditPropertyOption;
            m_ExEvent.Raise();
        }

        public ICommand DeletePropertyOptionCommand
        {
            get
            {
                return new RelayCommand(DeletePropertyOptionCommand_Execute, DeletePropertyOptionCommand_CanExecute);
            }
        }
        private bool DeletePropertyOptionCommand_CanExecute(object obj)
        {
            if (SelBatchPropertyOption == null) return false;

            return true;
        }
        private void DeletePropertyOptionCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(DeletePropertyOptionCommand_Execute)}");

            // The prompt joins the option's element category name and the option name with " : ".
            // For example, category "Doors" and option "Fire rating" give "Delete Batch Property
            // Option 'Doors : Fire rating' ?".
            if (System.Windows.MessageBox.Show(
                "Delete Batch Property Option '" + SelBatchPropertyOption.PropertyOpt.Elem.Category.Name + " : " + SelBatchPropertyOption.Name + "' ?",
                "GarbeRen",
                System.Windows.MessageBoxButton.YesNo,
                System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
            {
                // Only a Yes answer marks the window busy and raises the event. Answering No
                // leaves WaitingForRevit and the handler's fields exactly as they were.
                WaitingForRevit = true;
                m_Handler.vBatchOptionBrowser = this;
                m_Handler.request = BatchOptionBrowserRequest.DeletePropertyOption;
                m_ExEvent.Raise();
            }
        }

        public ICommand SelectAffectedElementsCommand
        {
            get
            {
                return new RelayCommand(SelectAffectedElementsCommand_Execute, SelectAffectedElementsCommand_CanExecute);
            }
        }
        private bool SelectAffectedElementsCommand_CanExecute(object obj)
        {
            // Reads Count directly. This depends on the constructor and the selection handlers
            // always assigning a collection, so it is never null.
            if (SelAffectedElements.Count < 1) return false;
            return true;
        }
        private void SelectAffectedElementsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(SelectAffectedElementsCommand_Execute)}");

            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // ToList copies the selection. A later selection change in the grid, which assigns a
            // new collection, therefore cannot alter the list the handler receives.
            m_Handler.SelElems = SelAffectedElements.ToList<Autodesk.Revit.DB.Element>();
            // Select and Show take the same element list and differ only in this request kind.
            m_Handler.request = BatchOptionBrowserRequest.SelectElements;
            m_ExEvent.Raise();
        }

        public ICommand ShowAffectedElementsCommand
        {
            get
            {
                return new RelayCommand(ShowAffectedElementsCommand_Execute, ShowAffectedElementsCommand_CanExecute);
            }
        }
        private bool ShowAffectedElementsCommand_CanExecute(object obj)
        {
            if (SelAffectedElements.Count < 1) return false;
            return true;
        }
        private void ShowAffectedElementsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(ShowAffectedElementsCommand_Execute)}");

            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.SelElems = SelAffectedElements.ToList<Autodesk.Revit.DB.Element>();
            // Same list as the Select Affected command, with the ShowElements request instead.
            m_Handler.request = BatchOptionBrowserRequest.ShowElements;
            m_ExEvent.Raise();
        }

        public ICommand SelectExcludedElementsCommand
        {
            get
            {
                return new RelayCommand(SelectExcludedElementsCommand_Execute, SelectExcludedElementsCommand_CanExecute);
            }
        }
        private bool SelectExcludedElementsCommand_CanExecute(object obj)
        {
            if (SelExcludedElements.Count < 1) return false;
            return true;
        }
        private void SelectExcludedElementsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(SelectExcludedElementsCommand_Execute)}");

            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // Same as the affected-grid pair, but copying the excluded grid's selection.
            m_Handler.SelElems = SelExcludedElements.ToList<Autodesk.Revit.DB.Element>();
            m_Handler.request = BatchOptionBrowserRequest.SelectElements;
            m_ExEvent.Raise();
        }

        public ICommand ShowExcludedElementsCommand
        {
            get
            {
                return new RelayCommand(ShowExcludedElementsCommand_Execute, ShowExcludedElementsCommand_CanExecute);
            }
        }
        private bool ShowExcludedElementsCommand_CanExecute(object obj)
        {
            if (SelExcludedElements.Count < 1) return false;
            return true;
        }
        private void ShowExcludedElementsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(ShowExcludedElementsCommand_Execute)}");

            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // Excluded-grid selection sent with the ShowElements request.
            m_Handler.SelElems = SelExcludedElements.ToList<Autodesk.Revit.DB.Element>();
            m_Handler.request = BatchOptionBrowserRequest.ShowElements;
            m_ExEvent.Raise();
        }

        public ICommand SelectIncludedElementsCommand
        {
            get
            {
                return new RelayCommand(SelectIncludedElementsCommand_Execute, SelectIncludedElementsCommand_CanExecute);
            }
        }
        private bool SelectIncludedElementsCommand_CanExecute(object obj)
        {
            if (SelIncludedElements.Count < 1) return false;
            return true;
        }
        private void SelectIncludedElementsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(SelectIncludedElementsCommand_Execute)}");

            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // Included-grid selection sent with the SelectElements request.
            m_Handler.SelElems = SelIncludedElements.ToList<Autodesk.Revit.DB.Element>();
            m_Handler.request = BatchOptionBrowserRequest.SelectElements;
            m_ExEvent.Raise();
        }

        public ICommand ShowIncludedElementsCommand
        {
            get
            {
                return new RelayCommand(ShowIncludedElementsCommand_Execute, ShowIncludedElementsCommand_CanExecute);
            }
        }
        private bool ShowIncludedElementsCommand_CanExecute(object obj)
        {
            if (SelIncludedElements.Count < 1) return false;
            return true;
        }
        private void ShowIncludedElementsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(ShowIncludedElementsCommand_Execute)}");

            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // Included-grid selection sent with the ShowElements request.
            m_Handler.SelElems = SelIncludedElements.ToList<Autodesk.Revit.DB.Element>();
            m_Handler.request = BatchOptionBrowserRequest.ShowElements;
            m_ExEvent.Raise();
        }

        public ICommand ExcludeObjectsFromPropertyOptionCommand
        {
            get
            {
                return new RelayCommand(ExcludeObjectsFromPropertyOptionCommand_Execute, ExcludeObjectsFromPropertyOptionCommand_CanExecute);
            }
        }
        private bool ExcludeObjectsFromPropertyOptionCommand_CanExecute(object obj)
        {
            if (SelBatchPropertyOption == null) return false;
            return true;
        }
        private void ExcludeObjectsFromPropertyOptionCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(ExcludeObjectsFromPropertyOptionCommand_Execute)}");

            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // SelElems is cleared so that a list left over from an earlier Select or Show request
            // is not passed along. The option is identified only by its Id.
            m_Handler.SelElems = null;
            m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id;
            m_Handler.request = BatchOptionBrowserRequest.ExcludeObjects;
            m_ExEvent.Raise();
        }

        public ICommand IncludeObjectsWithPropertyOptionCommand
        {
            get
            {
                return new RelayCommand(IncludeObjectsWithPropertyOptionCommand_Execute, IncludeObjectsWithPropertyOptionCommand_CanExecute);
            }
        }
        private bool IncludeObjectsWithPropertyOptionCommand_CanExecute(object obj)
        {
            if (SelBatchPropertyOption == null) return false;
            return true;
        }
        private void IncludeObjectsWithPropertyOptionCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(IncludeObjectsWithPropertyOptionCommand_Execute)}");

            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // Same inputs as the exclude request, with the IncludeObjects request kind instead.
            m_Handler.SelElems = null;
            m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id;
            m_Handler.request = BatchOptionBrowserRequest.IncludeObjects;
            m_ExEvent.Raise();
        }



        public ICommand RemoveExcludeObjectsFromPropertyOptionCommand
        {
            get
            {
                return new RelayCommand(RemoveExcludeObjectsFromPropertyOptionCommand_Execute, RemoveExcludeObjectsFromPropertyOptionCommand_CanExecute);
            }
        }
        private bool RemoveExcludeObjectsFromPropertyOptionCommand_CanExecute(object obj)
        {
            if (SelBatchPropertyOption == null) return false;
            return true;
        }
        private void RemoveExcludeObjectsFromPropertyOptionCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(RemoveExcludeObjectsFromPropertyOptionCommand_Execute)}");

            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // Same null element list and option Id; the RemoveExcludeObjects request kind tells
            // this apart from ExcludeObjects.
            m_Handler.SelElems = null;
            m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id;
            m_Handler.request = BatchOptionBrowserRequest.RemoveExcludeObjects;
            m_ExEvent.Raise();
        }


        public ICommand RemoveIncludeObjectsWithPropertyOptionCommand
        {
            get
            {
                return new RelayCommand(RemoveIncludeObjectsWithPropertyOptionCommand_Execute, RemoveIncludeObjectsWithPropertyOptionCommand_CanExecute);
            }
        }
        private bool RemoveIncludeObjectsWithPropertyOptionCommand_CanExecute(object obj)
        {
            if (SelBatchPropertyOption == null) return false;
            return true;
        }
        private void RemoveIncludeObjectsWithPropertyOptionCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowser)}.{nameof(RemoveIncludeObjectsWithPropertyOptionCommand_Execute)}");

            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // Same inputs again, paired with the RemoveIncludeObjects request kind.
            m_Handler.SelElems = null;
            m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id;
            m_Handler.request = BatchOptionBrowserRequest.RemoveIncludeObjects;
            m_ExEvent.Raise();
        }




        //
        // Construction
        //
        public BatchOptionBrowser()
        {
            // InitializeComponent builds the XAML tree, including the named data grids whose
            // SelectedItems the selection handlers read.
            InitializeComponent();

            // Every collection starts empty rather than null. The Select and Show CanExecute
            // checks read Count on the three selection collections before any row has been
            // selected.
            BatchPropertyOptions = new ObservableCollection<BatchPropertyOpt>();
            SelAffectedElements = new ObservableCollection<Autodesk.Revit.DB.Element>();
            SelExcludedElements = new ObservableCollection<Autodesk.Revit.DB.Element>();
            SelIncludedElements = new ObservableCollection<Autodesk.Revit.DB.Element>();

            // Starts as an empty string rather than null.
            ErrorMessage = "";
            
            // Binding the window to itself lets the XAML reach these dependency properties and
            // command properties directly.
            this.DataContext = this;
        }
    }
}
