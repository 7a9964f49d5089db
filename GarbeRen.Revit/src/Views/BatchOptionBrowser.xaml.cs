/*
 * A WPF window for browsing batch property options and the elements each one affects, excludes or
 * includes, which hands every model-changing action to Revit instead of doing it on the UI thread.
 * Each request writes its request kind, a reference to the window and any element list or option
 * Id onto the shared handler m_Handler, sets WaitingForRevit, and then raises m_ExEvent so Revit
 * runs the handler when it is ready. The three data grids' selection events keep the SelAffected,
 * SelExcluded and SelIncludedElements collections current. Those collections and
 * SelBatchPropertyOption decide which commands can run, and the window refuses to close while a
 * request is pending.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Windows.Threading;

namespace GarbeRen.Revit.Views {
    public partial class BatchOptionBrowser : Window {

        /// <summary>
        /// Every request writes its inputs here before raising m_ExEvent; it is public and never
        /// created in this class, so it must be assigned before RefreshAll or any command runs, or
        /// those calls throw on null.
        /// </summary>
        public BatchOptionBrowserHandler m_Handler;
        /// <summary>
        /// Raising it asks Revit to run its external handler later, outside this window's call
        /// stack; the window does not wait for the outcome.
        /// </summary>
        public ExternalEvent m_ExEvent;

        /// <summary>
        /// Set true by each request before the event is raised and read by Window_Closing to block
        /// closing, so it must be set back to false once a request is done or the window can never
        /// be closed.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty =
            DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(BatchOptionBrowser));

        public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register("ErrorMessage", typeof(string), typeof(BatchOptionBrowser));

        public static readonly DependencyProperty lspecFileProperty =
            DependencyProperty.Register("lspecFile", typeof(string), typeof(BatchOptionBrowser));

        /// <summary>
        /// The option list shown in the browser; the constructor starts it empty.
        /// </summary>
        public static readonly DependencyProperty BatchPropertyOptionsProperty =
            DependencyProperty.Register("BatchPropertyOptions", typeof(ObservableCollection<BatchPropertyOpt>), typeof(BatchOptionBrowser));

        /// <summary>
        /// The option the user has picked; Edit, Delete and the four Exclude/Include commands
        /// report CanExecute false while it is null.
        /// </summary>
        public static readonly DependencyProperty SelBatchPropertyOptionProperty =
            DependencyProperty.Register("SelBatchPropertyOption", typeof(BatchPropertyOpt), typeof(BatchOptionBrowser));

        /// <summary>
        /// These three hold the rows currently selected in the matching data grids, rebuilt by the
        /// SelectionChanged handlers below; the Select and Show commands copy their element lists
        /// from them.
        /// </summary>
        public static readonly DependencyProperty SelAffectedElementsProperty =
            DependencyProperty.Register("SelAffectedElements", typeof(ObservableCollection<Element>), typeof(BatchOptionBrowser));

        public static readonly DependencyProperty SelExcludedElementsProperty =
            DependencyProperty.Register("SelExcludedElements", typeof(ObservableCollection<Element>), typeof(BatchOptionBrowser));

        public static readonly DependencyProperty SelIncludedElementsProperty =
            DependencyProperty.Register("SelIncludedElements", typeof(ObservableCollection<Element>), typeof(BatchOptionBrowser));

        /// <summary>
        /// The property is registered without a default value, so it reads false until a request
        /// sets it.
        /// </summary>
        public bool WaitingForRevit {
            get {
                return Conversions.ToBoolean(GetValue(WaitingForRevitProperty));
            }
            set {
                SetValue(WaitingForRevitProperty, value);
            }
        }

        public string ErrorMessage {
            get {
                return Conversions.ToString(GetValue(ErrorMessageProperty));
            }
            set {
                SetValue(ErrorMessageProperty, value);
            }
        }

        public string lspecFile {
            get {
                return Conversions.ToString(GetValue(lspecFileProperty));
            }
            set {
                SetValue(lspecFileProperty, value);
            }
        }

        public ObservableCollection<BatchPropertyOpt> BatchPropertyOptions {
            get {
                return (ObservableCollection<BatchPropertyOpt>)GetValue(BatchPropertyOptionsProperty);
            }
            set {
                SetValue(BatchPropertyOptionsProperty, value);
            }
        }

        public BatchPropertyOpt SelBatchPropertyOption {
            get {
                return (BatchPropertyOpt)GetValue(SelBatchPropertyOptionProperty);
            }
            set {
                SetValue(SelBatchPropertyOptionProperty, value);
            }
        }

        public ObservableCollection<Element> SelAffectedElements {
            get {
                return (ObservableCollection<Element>)GetValue(SelAffectedElementsProperty);
            }
            set {
                SetValue(SelAffectedElementsProperty, value);
            }
        }

        public ObservableCollection<Element> SelExcludedElements {
            get {
                return (ObservableCollection<Element>)GetValue(SelExcludedElementsProperty);
            }
            set {
                SetValue(SelExcludedElementsProperty, value);
            }
        }

        public ObservableCollection<Element> SelIncludedElements {
            get {
                return (ObservableCollection<Element>)GetValue(SelIncludedElementsProperty);
            }
            set {
                SetValue(SelIncludedElementsProperty, value);
            }
        }

        /// <summary>
        /// Asks Revit to reload the browser's content through the same handler path as the
        /// commands, without setting any element list or option Id on the handler.
        /// </summary>
        public void RefreshAll() {
            Logger.LogDebug("BatchOptionBrowser" + "." + "RefreshAll");
            // The flag, the window reference and the request kind are all set before Raise,
            // because the handler only reads them when Revit later runs it; a second request made
            // before then overwrites these shared fields.
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.request = BatchOptionBrowserRequest.Refresh;
            m_ExEvent.Raise();
        }

        /// <summary>
        /// Replaces the collection instead of clearing it, so SetValue raises a property change for
        /// bindings; e.g. picking three rows yields a collection of three, which enables the Select
        /// and Show Affected commands.
        /// </summary>
        private void dgBatchPropertyOptionAffectedElements_SelectionChanged(object sender, SelectionChangedEventArgs e) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "dgBatchPropertyOptionAffectedElements_SelectionChanged");
            SelAffectedElements = new ObservableCollection<Element>();
            // The foreach casts every selected item to Element, so each row in this grid has to be
            // a Revit Element.
            foreach (Element obj in dgBatchPropertyOptionAffectedElements.SelectedItems)
                SelAffectedElements.Add(obj);
        }

        /// <summary>
        /// Same rebuild as the affected grid, feeding the Excluded Select and Show commands.
        /// </summary>
        private void dgBatchPropertyOptionExcludedElements_SelectionChanged(object sender, SelectionChangedEventArgs e) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "dgBatchPropertyOptionExcludedElements_SelectionChanged");
            SelExcludedElements = new ObservableCollection<Element>();
            foreach (Element obj in dgBatchPropertyOptionExcludedElements.SelectedItems)
                SelExcludedElements.Add(obj);
        }

        private void dgBatchPropertyOptionIncludedElements_SelectionChanged(object sender, SelectionChangedEventArgs e) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "dgBatchPropertyOptionIncludedElements_SelectionChanged");
            SelIncludedElements = new ObservableCollection<Element>();
            foreach (Element obj in dgBatchPropertyOptionIncludedElements.SelectedItems)
                SelIncludedElements.Add(obj);
        }

        /// <summary>
        /// Closing is cancelled while a request is pending, because the handler has been given this
        /// window through vBatchOptionBrowser and may still use it.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e) {
            if (WaitingForRevit)
                e.Cancel = true;
        }

        /// <summary>
        /// Each read builds a new RelayCommand pairing the Execute and CanExecute methods below;
        /// every command property in this window follows this pattern.
        /// </summary>
        public ICommand AddPropertyOptionCommand {
            get {
                return new RelayCommand(AddPropertyOptionCommandExecute, AddPropertyOptionCommandCanExecute);
            }
        }

        /// <summary>
        /// Adding needs no selection, so this command is always available.
        /// </summary>
        private bool AddPropertyOptionCommandCanExecute(object obj) {
            return true;
        }

        private void AddPropertyOptionCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "AddPropertyOptionCommand_Execute");
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.request = BatchOptionBrowserRequest.AddPropertyOption;
            m_ExEvent.Raise();
        }

        public ICommand EditPropertyOptionCommand {
            get {
                return new RelayCommand(EditPropertyOptionCommandExecute, EditPropertyOptionCommandCanExecute);
            }
        }

        private bool EditPropertyOptionCommandCanExecute(object obj) {
            if (SelBatchPropertyOption == null)
                return false;
            return true;
        }

        private void EditPropertyOptionCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "EditPropertyOptionCommand_Execute");
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.request = BatchOptionBrowserRequest.EditPropertyOption;
            m_ExEvent.Raise();
        }

        public ICommand DeletePropertyOptionCommand {
            get {
                return new RelayCommand(DeletePropertyOptionCommandExecute, DeletePropertyOptionCommandCanExecute);
            }
        }

        private bool DeletePropertyOptionCommandCanExecute(object obj) {
            if (SelBatchPropertyOption == null)
                return false;
            return true;
        }

        /// <summary>
        /// Asks for confirmation first; answering No returns without setting WaitingForRevit or
        /// touching the handler.
        /// </summary>
        private void DeletePropertyOptionCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "DeletePropertyOptionCommand_Execute");
            // The prompt text reads the option's PropertyOpt.Elem.Category.Name, so those
            // references must be non-null or building the message throws before anything is sent
            // to Revit.
            if (System.Windows.MessageBox.Show("Delete Batch Property Option '" + SelBatchPropertyOption.PropertyOpt.Elem.Category.Name + " : " + SelBatchPropertyOption.Name + "' ?",
                "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes) {
                WaitingForRevit = true;
                m_Handler.vBatchOptionBrowser = this;
                m_Handler.request = BatchOptionBrowserRequest.DeletePropertyOption;
                m_ExEvent.Raise();
            }
        }

        public ICommand SelectAffectedElementsCommand {
            get {
                return new RelayCommand(SelectAffectedElementsCommandExecute, SelectAffectedElementsCommandCanExecute);
            }
        }

        /// <summary>
        /// Disabled until at least one affected row is selected: a count of 0 gives false, and 1 or
        /// more gives true.
        /// </summary>
        private bool SelectAffectedElementsCommandCanExecute(object obj) {
            if (SelAffectedElements.Count < 1)
                return false;
            return true;
        }

        /// <summary>
        /// Select and Show for a grid pass the same element list and differ only in request kind,
        /// SelectElements versus ShowElements, which the handler tells apart.
        /// </summary>
        private void SelectAffectedElementsCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "SelectAffectedElementsCommand_Execute");
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // ToList copies the selection into a new list, so the handler's input stays fixed even
            // if the grid selection changes before Revit runs the event.
            m_Handler.SelElems = SelAffectedElements.ToList();
            m_Handler.request = BatchOptionBrowserRequest.SelectElements;
            m_ExEvent.Raise();
        }

        public ICommand ShowAffectedElementsCommand {
            get {
                return new RelayCommand(ShowAffectedElementsCommandExecute, ShowAffectedElementsCommandCanExecute);
            }
        }

        private bool ShowAffectedElementsCommandCanExecute(object obj) {
            if (SelAffectedElements.Count < 1)
                return false;
            return true;
        }

        private void ShowAffectedElementsCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "ShowAffectedElementsCommand_Execute");
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.SelElems = SelAffectedElements.ToList();
            m_Handler.request = BatchOptionBrowserRequest.ShowElements;
            m_ExEvent.Raise();
        }

        /// <summary>
        /// The Excluded and Included Select and Show commands below repeat the affected-elements
        /// pattern, each taking its list from its own grid's selection collection.
        /// </summary>
        public ICommand SelectExcludedElementsCommand {
            get {
                return new RelayCommand(SelectExcludedElementsCommandExecute, SelectExcludedElementsCommandCanExecute);
            }
        }

        private bool SelectExcludedElementsCommandCanExecute(object obj) {
            if (SelExcludedElements.Count < 1)
                return false;
            return true;
        }

        private void SelectExcludedElementsCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "SelectExcludedElementsCommand_Execute");
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.SelElems = SelExcludedElements.ToList();
            m_Handler.request = BatchOptionBrowserRequest.SelectElements;
            m_ExEvent.Raise();
        }

        public ICommand ShowExcludedElementsCommand {
            get {
                return new RelayCommand(ShowExcludedElementsCommandExecute, ShowExcludedElementsCommandCanExecute);
            }
        }

        private bool ShowExcludedElementsCommandCanExecute(object obj) {
            if (SelExcludedElements.Count < 1)
                return false;
            return true;
        }

        /// <summary>
        /// Same request as Show Affected, but the handler receives the elements selected in the
        /// excluded grid.
        /// </summary>
        private void ShowExcludedElementsCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "ShowExcludedElementsCommand_Execute");
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.SelElems = SelExcludedElements.ToList();
            m_Handler.request = BatchOptionBrowserRequest.ShowElements;
            m_ExEvent.Raise();
        }

        public ICommand SelectIncludedElementsCommand {
            get {
                return new RelayCommand(SelectIncludedElementsCommandExecute, SelectIncludedElementsCommandCanExecute);
            }
        }

        private bool SelectIncludedElementsCommandCanExecute(object obj) {
            if (SelIncludedElements.Count < 1)
                return false;
            return true;
        }

        private void SelectIncludedElementsCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "SelectIncludedElementsCommand_Execute");
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.SelElems = SelIncludedElements.ToList();
            m_Handler.request = BatchOptionBrowserRequest.SelectElements;
            m_ExEvent.Raise();
        }

        public ICommand ShowIncludedElementsCommand {
            get {
                return new RelayCommand(ShowIncludedElementsCommandExecute, ShowIncludedElementsCommandCanExecute);
            }
        }

        private bool ShowIncludedElementsCommandCanExecute(object obj) {
            if (SelIncludedElements.Count < 1)
                return false;
            return true;
        }

        /// <summary>
        /// Same request as Show Affected, but the handler receives the elements selected in the
        /// included grid.
        /// </summary>
        private void ShowIncludedElementsCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "ShowIncludedElementsCommand_Execute");
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.SelElems = SelIncludedElements.ToList();
            m_Handler.request = BatchOptionBrowserRequest.ShowElements;
            m_ExEvent.Raise();
        }

        public ICommand ExcludeObjectsFromPropertyOptionCommand {
            get {
                return new RelayCommand(ExcludeObjectsFromPropertyOptionCommandExecute, ExcludeObjectsFromPropertyOptionCommandCanExecute);
            }
        }

        private bool ExcludeObjectsFromPropertyOptionCommandCanExecute(object obj) {
            if (SelBatchPropertyOption == null)
                return false;
            return true;
        }

        /// <summary>
        /// Sends the selected option's Id as BatchOptionGuid instead of an element list; which
        /// elements get excluded is left to the handler.
        /// </summary>
        private void ExcludeObjectsFromPropertyOptionCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "ExcludeObjectsFromPropertyOptionCommand_Execute");
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            // Clears any element list left from an earlier Select or Show request, so only the
            // option Id travels with this request.
            m_Handler.SelElems = null;
            m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id;
            m_Handler.request = BatchOptionBrowserRequest.ExcludeObjects;
            m_ExEvent.Raise();
        }

        public ICommand IncludeObjectsWithPropertyOptionCommand {
            get {
                return new RelayCommand(IncludeObjectsWithPropertyOptionCommandExecute, IncludeObjectsWithPropertyOptionCommandCanExecute);
            }
        }

        private bool IncludeObjectsWithPropertyOptionCommandCanExecute(object obj) {
            if (SelBatchPropertyOption == null)
                return false;
            return true;
        }

        /// <summary>
        /// Same inputs as Exclude, with the IncludeObjects request kind.
        /// </summary>
        private void IncludeObjectsWithPropertyOptionCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "IncludeObjectsWithPropertyOptionCommand_Execute");
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.SelElems = null;
            m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id;
            m_Handler.request = BatchOptionBrowserRequest.IncludeObjects;
            m_ExEvent.Raise();
        }

        public ICommand RemoveExcludeObjectsFromPropertyOptionCommand {
            get {
                return new RelayCommand(RemoveExcludeObjectsFromPropertyOptionCommandExecute, RemoveExcludeObjectsFromPropertyOptionCommandCanExecute);
            }
        }

        private bool RemoveExcludeObjectsFromPropertyOptionCommandCanExecute(object obj) {
            if (SelBatchPropertyOption == null)
                return false;
            return true;
        }

        /// <summary>
        /// The two Remove commands send the same option Id and differ only in request kind,
        /// RemoveExcludeObjects here and RemoveIncludeObjects below.
        /// </summary>
        private void RemoveExcludeObjectsFromPropertyOptionCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "RemoveExcludeObjectsFromPropertyOptionCommand_Execute");
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.SelElems = null;
            m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id;
            m_Handler.request = BatchOptionBrowserRequest.RemoveExcludeObjects;
            m_ExEvent.Raise();
        }

        public ICommand RemoveIncludeObjectsWithPropertyOptionCommand {
            get {
                return new RelayCommand(RemoveIncludeObjectsWithPropertyOptionCommandExecute, RemoveIncludeObjectsWithPropertyOptionCommandCanExecute);
            }
        }

        private bool RemoveIncludeObjectsWithPropertyOptionCommandCanExecute(object obj) {
            if (SelBatchPropertyOption == null)
                return false;
            return true;
        }

        /// <summary>
        /// Like the other option-based requests, this clears SelElems and passes only the selected
        /// option's Id.
        /// </summary>
        private void RemoveIncludeObjectsWithPropertyOptionCommandExecute(object obj) {
            Logger.LogDebug("BatchOptionBrowser" + "." + "RemoveIncludeObjectsWithPropertyOptionCommand_Execute");
            WaitingForRevit = true;
            m_Handler.vBatchOptionBrowser = this;
            m_Handler.SelElems = null;
            m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id;
            m_Handler.request = BatchOptionBrowserRequest.RemoveIncludeObjects;
            m_ExEvent.Raise();
        }

        /// <summary>
        /// The collections are created before DataContext is set, so bindings and the Count checks
        /// in CanExecute never see null; InitializeComponent runs first to build the XAML controls
        /// those properties bind to.
        /// </summary>
        public BatchOptionBrowser() {
            InitializeComponent();
            BatchPropertyOptions = new ObservableCollection<BatchPropertyOpt>();
            SelAffectedElements = new ObservableCollection<Element>();
            SelExcludedElements = new ObservableCollection<Element>();
            SelIncludedElements = new ObservableCollection<Element>();
            ErrorMessage = "";
            // Binding to the window itself makes the dependency properties and command properties
            // above the XAML's binding source.
            DataContext = this;
        }
    }
}
