/*
 * Hosts a WPF window whose XAML binds to the window's own dependency properties, because the
 * constructor sets DataContext to the window itself. Work that must run inside Revit is not done
 * here. The window sets a request value on m_Handler and raises m_ExEvent; for selection changes
 * and removals it also sets WaitingForRevit, which stops the window from closing. The caller must
 * assign m_Handler and m_ExEvent and fill Opts before the window loads, because loading selects
 * Opts[0] and so sends the first request. After the window closes, the caller reads DialogResult,
 * valuesSaved, Cancel and PickPoints to learn which exit ended it.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Views
{
    public partial class CopyDialog : Window
    {
        /// <summary>
        /// Each Raise in this class is preceded by setting request on this handler; Window_Closed
        /// clears the field, so no request can be sent after the window has closed.
        /// </summary>
        public SelPropertyOptHandler m_Handler;

        /// <summary>
        /// Revit external event that runs m_Handler. Raise only queues the request and Revit calls
        /// the handler later, so nothing the handler changes is visible when Raise returns.
        /// </summary>
        public ExternalEvent m_ExEvent;

        public View ActiveView;

        /// <summary>
        /// Starts false in the constructor and becomes true only in OkCommand_Execute, which lets
        /// the caller tell that exit apart from Ok2Command, which sets DialogResult alone.
        /// </summary>
        public bool valuesSaved;

        /// <summary>
        /// Registered without metadata, so it defaults to false; it is set to true before each
        /// request the window must wait for, and nothing in this class sets it back to false.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register(nameof(WaitingForRevit), typeof(bool), typeof(CopyDialog));

        public bool WaitingForRevit
        {
            get => Conversions.ToBoolean(GetValue(WaitingForRevitProperty));
            set => SetValue(WaitingForRevitProperty, value);
        }

        public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register(nameof(SelElemCount), typeof(int), typeof(CopyDialog));

        public int SelElemCount
        {
            get => Conversions.ToInteger(GetValue(SelElemCountProperty));
            set => SetValue(SelElemCountProperty, value);
        }

        public static readonly DependencyProperty OptsProperty = DependencyProperty.Register(nameof(Opts), typeof(ObservableCollection<PropertyOpt>), typeof(CopyDialog));

        public ObservableCollection<PropertyOpt> Opts
        {
            get => (ObservableCollection<PropertyOpt>)GetValue(OptsProperty);
            set => SetValue(OptsProperty, value);
        }

        public static readonly DependencyProperty TransformOptsProperty = DependencyProperty.Register(nameof(TransformOpts), typeof(ObservableCollection<TransformOpt>), typeof(CopyDialog));

        public ObservableCollection<TransformOpt> TransformOpts
        {
            get => (ObservableCollection<TransformOpt>)GetValue(TransformOptsProperty);
            set => SetValue(TransformOptsProperty, value);
        }

        public static readonly DependencyProperty ScopeBoxOptsProperty = DependencyProperty.Register(nameof(ScopeBoxOpts), typeof(ObservableCollection<ScopeBoxOpt>), typeof(CopyDialog));

        public ObservableCollection<ScopeBoxOpt> ScopeBoxOpts
        {
            get => (ObservableCollection<ScopeBoxOpt>)GetValue(ScopeBoxOptsProperty);
            set => SetValue(ScopeBoxOptsProperty, value);
        }

        public static readonly DependencyProperty ObjectOptsProperty = DependencyProperty.Register(nameof(ObjectOpts), typeof(ObservableCollection<ObjectOpt>), typeof(CopyDialog));

        public ObservableCollection<ObjectOpt> ObjectOpts
        {
            get => (ObservableCollection<ObjectOpt>)GetValue(ObjectOptsProperty);
            set => SetValue(ObjectOptsProperty, value);
        }

        public static readonly DependencyProperty TextOptsProperty = DependencyProperty.Register(nameof(TextOpts), typeof(ObservableCollection<TextOpt>), typeof(CopyDialog));

        public ObservableCollection<TextOpt> TextOpts
        {
            get => (ObservableCollection<TextOpt>)GetValue(TextOptsProperty);
            set => SetValue(TextOptsProperty, value);
        }

        /// <summary>
        /// Unlike the other properties, this one has a change callback, so each new selection sends
        /// a SelChanged request to Revit.
        /// </summary>
        public static readonly DependencyProperty SelOptProperty = DependencyProperty.Register(nameof(SelOpt), typeof(PropertyOpt), typeof(CopyDialog), new FrameworkPropertyMetadata(OnSelOptChanged));

        public PropertyOpt SelOpt
        {
            get => (PropertyOpt)GetValue(SelOptProperty);
            set => SetValue(SelOptProperty, value);
        }

        /// <summary>
        /// WPF calls this only when the effective value changes, so assigning the same PropertyOpt
        /// again sends nothing. Example: Window_Loaded moves SelOpt from null to Opts[0], which
        /// counts as a change, so a SelChanged request goes out at startup.
        /// </summary>
        private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CopyDialog)}.{nameof(OnSelOptChanged)}");

            var parent = (CopyDialog)d;
            // Set before Raise so the window cannot be closed while the request is pending.
            parent.WaitingForRevit = true;
            parent.m_Handler.request = SelPropertyOptRequest.SelChanged;
            parent.m_ExEvent.Raise();
        }

        /// <summary>
        /// X, Y and Z hold the three offsets the user enters; OkCommand and Ok2Command stay
        /// disabled while all three are zero.
        /// </summary>
        public static readonly DependencyProperty XProperty = DependencyProperty.Register(nameof(X), typeof(UnitViewModel), typeof(CopyDialog));

        public UnitViewModel X
        {
            get => (UnitViewModel)GetValue(XProperty);
            set => SetValue(XProperty, value);
        }

        public static readonly DependencyProperty YProperty = DependencyProperty.Register(nameof(Y), typeof(UnitViewModel), typeof(CopyDialog));

        public UnitViewModel Y
        {
            get => (UnitViewModel)GetValue(YProperty);
            set => SetValue(YProperty, value);
        }

        public static readonly DependencyProperty ZProperty = DependencyProperty.Register(nameof(Z), typeof(UnitViewModel), typeof(CopyDialog));

        public UnitViewModel Z
        {
            get => (UnitViewModel)GetValue(ZProperty);
            set => SetValue(ZProperty, value);
        }

        public static readonly DependencyProperty ConditionIdProperty = DependencyProperty.Register(nameof(ConditionId), typeof(string), typeof(CopyDialog));

        public string ConditionId
        {
            get => Conversions.ToString(GetValue(ConditionIdProperty));
            set => SetValue(ConditionIdProperty, value);
        }

        public static readonly DependencyProperty ConditionProperty = DependencyProperty.Register(nameof(Condition), typeof(string), typeof(CopyDialog));

        public string Condition
        {
            get => Conversions.ToString(GetValue(ConditionProperty));
            set => SetValue(ConditionProperty, value);
        }

        public static readonly DependencyProperty RulesProperty = DependencyProperty.Register(nameof(Rules), typeof(string), typeof(CopyDialog));

        public string Rules
        {
            get => Conversions.ToString(GetValue(RulesProperty));
            set => SetValue(RulesProperty, value);
        }

        /// <summary>
        /// Set only by CancelCommand, so the caller can tell that exit from Cancel2Command and from
        /// the title-bar close, which both leave it false.
        /// </summary>
        public static readonly DependencyProperty CancelProperty = DependencyProperty.Register(nameof(Cancel), typeof(bool), typeof(CopyDialog));

        public bool Cancel
        {
            get => Conversions.ToBoolean(GetValue(CancelProperty));
            set => SetValue(CancelProperty, value);
        }

        /// <summary>
        /// Set by PickPointsCommand, which closes without setting DialogResult, so ShowDialog
        /// returns false and this flag is the only marker of that exit.
        /// </summary>
        public static readonly DependencyProperty PickPointsProperty = DependencyProperty.Register(nameof(PickPoints), typeof(bool), typeof(CopyDialog));

        public bool PickPoints
        {
            get => Conversions.ToBoolean(GetValue(PickPointsProperty));
            set => SetValue(PickPointsProperty, value);
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Opts must hold at least one option by now; if the collection is empty, this index
            // throws ArgumentOutOfRangeException.
            SelOpt = Opts[0];
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // Closing is refused while a Revit request is pending, whether it comes from the title
            // bar or from a command's Close call; WaitingForRevit has to be cleared first.
            if (WaitingForRevit)
                e.Cancel = true;
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Releases the window's ties to Revit: it drops the binding source, disposes the
            // external event and clears the handler and the application-wide SelPropertyOpt
            // reference, so the dialog cannot be reused after it closes.
            this.DataContext = null;
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
            ExtApp.thisApp.SelPropertyOpt = null;
        }

        /// <summary>
        /// Unlike selection changes and removals, this request does not set WaitingForRevit, so the
        /// window can still close while the request is queued.
        /// </summary>
        private void EditOption(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(CopyDialog)}.{nameof(EditOption)}");
            m_Handler.request = SelPropertyOptRequest.ShowEditDialog;
            m_ExEvent.Raise();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Each read of this property builds a new RelayCommand; the two methods below supply its
        /// action and its enable test.
        /// </summary>
        public ICommand OkCommand => new RelayCommand(new Action<object>(OkCommand_Execute), new Predicate<object>(OkCommand_CanExecute));

        private bool OkCommand_CanExecute(object obj)
        {
            // Enabled when any offset is nonzero. Example: X 0, Y 0, Z 0 disables it, while X 0, Y
            // 0, Z 2.5 enables it. The test uses exact equality, so a tiny value such as 0.0001
            // counts as nonzero.
            if (X.UserInputTypeDouble == 0d && Y.UserInputTypeDouble == 0d && Z.UserInputTypeDouble == 0d)
                return false;
            return true;
        }

        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(CopyDialog)}.{nameof(OkCommand_Execute)}");

            // DialogResult can be set only on a window shown with ShowDialog; otherwise WPF throws
            // InvalidOperationException.
            DialogResult = true;
            Close();
            // Close does not end this method, so the flag is still written after it; this line is
            // the only difference from Ok2Command_Execute.
            valuesSaved = true;
        }

        public ICommand CancelCommand => new RelayCommand(new Action<object>(CancelCommand_Execute), new Predicate<object>(CancelCommand_CanExecute));

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(CopyDialog)}.{nameof(CancelCommand_Execute)}");
            // Marks this exit so the caller can separate it from Cancel2Command and from the
            // title-bar close.
            Cancel = true;
            Close();
        }

        public ICommand Ok2Command => new RelayCommand(new Action<object>(Ok2Command_Execute), new Predicate<object>(Ok2Command_CanExecute));

        private bool Ok2Command_CanExecute(object obj)
        {
            if (X.UserInputTypeDouble == 0d && Y.UserInputTypeDouble == 0d && Z.UserInputTypeDouble == 0d)
                return false;
            return true;
        }

        /// <summary>
        /// Same exit as OkCommand_Execute, except that valuesSaved stays false.
        /// </summary>
        private void Ok2Command_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(CopyDialog)}.{nameof(Ok2Command_Execute)}");

            DialogResult = true;
            Close();
        }

        public ICommand Cancel2Command => new RelayCommand(new Action<object>(Cancel2Command_Execute), new Predicate<object>(Cancel2Command_CanExecute));

        private bool Cancel2Command_CanExecute(object obj)
        {
            return true;
        }

        private void Cancel2Command_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(CopyDialog)}.{nameof(Cancel2Command_Execute)}");
            // Closes with no flag set, so DialogResult stays unset and Cancel stays false.
            Close();
        }

        public ICommand PickPointsCommand => new RelayCommand(new Action<object>(PickPointsCommand_Execute), new Predicate<object>(PickPointsCommand_CanExecute));

        private bool PickPointsCommand_CanExecute(object obj)
        {
            return true;
        }

        private void PickPointsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(CopyDialog)}.{nameof(PickPointsCommand_Execute)}");
            PickPoints = true;
            Close();
        }

        public ICommand DeleteCommand => new RelayCommand(new Action<object>(DeleteCommand_Execute), new Predicate<object>(DeleteCommand_CanExecute));

        private bool DeleteCommand_CanExecute(object obj)
        {
            // Disabled only when SelOpt has conditions and the first one's Rule is null or empty.
            // Example: with no conditions the command is enabled; if the first condition's Rule is
            // empty it is disabled; later conditions are never checked.
            if (SelOpt.Conditions.Count > 0 && string.IsNullOrEmpty(SelOpt.Conditions[0].Rule))
                return false;
            return true;
        }

        private void DeleteCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(CopyDialog), nameof(DeleteCommand_Execute)));

            // The prompt shows how many elements carry the option, taken from SelOpt.Elems.Count.
            // Only Yes sends the request; No leaves everything unchanged.
            if (MessageBox.Show("Remove Property Option from (" + Conversions.ToString(SelOpt.Elems.Count) + ") object(s)?", "Remove Property Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                // Blocks closing until the removal has been handled.
                WaitingForRevit = true;
                m_Handler.request = SelPropertyOptRequest.RemoveOpt;
                m_ExEvent.Raise();
            }
        }

        /// <summary>
        /// _doc is not stored on the window itself; it reaches TextBox_PreviewTextInput only
        /// through X.doc.
        /// </summary>
        public CopyDialog(View _view, Document _doc)
        {
            valuesSaved = false;
            InitializeComponent();
            ActiveView = _view;
            Opts = new ObservableCollection<PropertyOpt>();
            TransformOpts = new ObservableCollection<TransformOpt>();
            ScopeBoxOpts = new ObservableCollection<ScopeBoxOpt>();
            ObjectOpts = new ObservableCollection<ObjectOpt>();
            TextOpts = new ObservableCollection<TextOpt>();
            // Each offset gets its own UnitViewModel on the same document.
            X = new UnitViewModel(_doc, null);
            Y = new UnitViewModel(_doc, null);
            Z = new UnitViewModel(_doc, null);
            // DataContext is set last, so bindings that depend on it resolve against the fully
            // set-up window.
            DataContext = this;
        }

        private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // DataContext is null after Window_Closed, so input events that arrive late stop here.
            var parent = this.DataContext as CopyDialog;
            if (parent == null)
                return;

            // The box is limited to integer input only for imperial documents; in metric documents
            // this handler lets any text through.
            if (parent.X.doc.DisplayUnitSystem == DisplayUnit.IMPERIAL)
                InputValidationHelper.RestrictToIntegerInput(sender, e);
        }
    }
}
