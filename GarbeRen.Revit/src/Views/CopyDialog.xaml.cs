/*
 * A WPF copy dialog that binds to itself and keeps all of its state in dependency properties: the
 * X/Y/Z offsets, the option collections, the selected option and the outcome flags. It does not
 * call Revit directly. Selection changes, edits and removals set a request kind on the shared
 * handler and then raise the external event. WaitingForRevit is raised for the selection and
 * removal requests, and while it is true the window refuses to close. After the dialog closes, the
 * caller reads the outcome from DialogResult, Cancel, PickPoints and valuesSaved.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.UI;
using GarbeRen.Revit;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using UserControl = System.Windows.Controls.UserControl;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated()]
    public partial class CopyDialog : System.Windows.Window, System.Windows.Markup.IComponentConnector
    {
        /// <summary>
        /// Holds the request kind for the external event. The caller must assign this field and
        /// m_ExEvent before the window loads, because Window_Loaded sets SelOpt and its change
        /// callback dereferences both.
        /// </summary>
        public SelPropertyOptHandler m_Handler;
        public ExternalEvent m_ExEvent;
        /// <summary>
        /// Set by the constructor and not read anywhere in this file.
        /// </summary>
        public Autodesk.Revit.DB.View ActiveView;
        /// <summary>
        /// Only OkCommand_Execute sets this to true; every other way of closing leaves it false.
        /// </summary>
        public bool valuesSaved;
        /// <summary>
        /// These are registered without metadata, so each starts at the default for its type:
        /// false, 0 or null. The constructor replaces the collection and unit defaults.
        /// </summary>
        public static readonly System.Windows.DependencyProperty WaitingForRevitProperty = System.Windows.DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty SelElemCountProperty = System.Windows.DependencyProperty.Register("SelElemCount", typeof(int), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty OptsProperty = System.Windows.DependencyProperty.Register("Opts", typeof(ObservableCollection<PropertyOpt>), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty TransformOptsProperty = System.Windows.DependencyProperty.Register("TransformOpts", typeof(ObservableCollection<TransformOpt>), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty ScopeBoxOptsProperty = System.Windows.DependencyProperty.Register("ScopeBoxOpts", typeof(ObservableCollection<ScopeBoxOpt>), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty ObjectOptsProperty = System.Windows.DependencyProperty.Register("ObjectOpts", typeof(ObservableCollection<ObjectOpt>), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty TextOptsProperty = System.Windows.DependencyProperty.Register("TextOpts", typeof(ObservableCollection<TextOpt>), typeof(CopyDialog));
        /// <summary>
        /// This is the only property with a change callback, so picking an option in the UI is what
        /// triggers a Revit request.
        /// </summary>
        public static readonly System.Windows.DependencyProperty SelOptProperty = System.Windows.DependencyProperty.Register("SelOpt", typeof(PropertyOpt), typeof(CopyDialog), new FrameworkPropertyMetadata(OnSelOptChanged));
        public static readonly System.Windows.DependencyProperty XProperty = System.Windows.DependencyProperty.Register("X", typeof(UnitViewModel), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty YProperty = System.Windows.DependencyProperty.Register("Y", typeof(UnitViewModel), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty ZProperty = System.Windows.DependencyProperty.Register("Z", typeof(UnitViewModel), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty ConditionIdProperty = System.Windows.DependencyProperty.Register("ConditionId", typeof(string), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty ConditionProperty = System.Windows.DependencyProperty.Register("Condition", typeof(string), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty RulesProperty = System.Windows.DependencyProperty.Register("Rules", typeof(string), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty CancelProperty = System.Windows.DependencyProperty.Register("Cancel", typeof(bool), typeof(CopyDialog));
        public static readonly System.Windows.DependencyProperty PickPointsProperty = System.Windows.DependencyProperty.Register("PickPoints", typeof(bool), typeof(CopyDialog));

        public bool WaitingForRevit
        {
            get
            {
                // The stored value is a boxed bool; Conversions.ToBoolean unboxes it.
                return Conversions.ToBoolean(base.GetValue(WaitingForRevitProperty));
            }

            set
            {
                base.SetValue(WaitingForRevitProperty, value);
            }
        }

        public int SelElemCount
        {
            get
            {
                return Conversions.ToInteger(base.GetValue(SelElemCountProperty));
            }

            set
            {
                base.SetValue(SelElemCountProperty, value);
            }
        }

        public ObservableCollection<PropertyOpt> Opts
        {
            get
            {
                return (ObservableCollection<PropertyOpt>)base.GetValue(OptsProperty);
            }

            set
            {
                base.SetValue(OptsProperty, value);
            }
        }

        public ObservableCollection<TransformOpt> TransformOpts
        {
            get
            {
                return (ObservableCollection<TransformOpt>)base.GetValue(TransformOptsProperty);
            }

            set
            {
                base.SetValue(TransformOptsProperty, value);
            }
        }

        public ObservableCollection<ScopeBoxOpt> ScopeBoxOpts
        {
            get
            {
                return (ObservableCollection<ScopeBoxOpt>)base.GetValue(ScopeBoxOptsProperty);
            }

            set
            {
                base.SetValue(ScopeBoxOptsProperty, value);
            }
        }

        public ObservableCollection<ObjectOpt> ObjectOpts
        {
            get
            {
                return (ObservableCollection<ObjectOpt>)base.GetValue(ObjectOptsProperty);
            }

            set
            {
                base.SetValue(ObjectOptsProperty, value);
            }
        }

        public ObservableCollection<TextOpt> TextOpts
        {
            get
            {
                return (ObservableCollection<TextOpt>)base.GetValue(TextOptsProperty);
            }

            set
            {
                base.SetValue(TextOptsProperty, value);
            }
        }

        public PropertyOpt SelOpt
        {
            get
            {
                return (PropertyOpt)base.GetValue(SelOptProperty);
            }

            set
            {
                base.SetValue(SelOptProperty, value);
            }
        }

        /// <summary>
        /// WPF runs this only when the value actually changes, and that includes the first
        /// assignment from null in Window_Loaded. The flag is set before Raise so that the window
        /// cannot close while the request is queued. Raise only queues the handler; Revit runs it
        /// later.
        /// </summary>
        private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug("CopyDialog.OnSelOptChanged");
            var sender = (CopyDialog)d;
            sender.WaitingForRevit = true;
            // This is a single shared field, so any request set before the event runs overwrites
            // this one.
            sender.m_Handler.request = SelPropertyOptRequest.SelChanged;
            sender.m_ExEvent.Raise();
        }

        public UnitViewModel X
        {
            get
            {
                return (UnitViewModel)base.GetValue(XProperty);
            }

            set
            {
                base.SetValue(XProperty, value);
            }
        }

        public UnitViewModel Y
        {
            get
            {
                return (UnitViewModel)base.GetValue(YProperty);
            }

            set
            {
                base.SetValue(YProperty, value);
            }
        }

        public UnitViewModel Z
        {
            get
            {
                return (UnitViewModel)base.GetValue(ZProperty);
            }

            set
            {
                base.SetValue(ZProperty, value);
            }
        }

        public string ConditionId
        {
            get
            {
                return Conversions.ToString(base.GetValue(ConditionIdProperty));
            }

            set
            {
                base.SetValue(ConditionIdProperty, value);
            }
        }

        public string Condition
        {
            get
            {
                return Conversions.ToString(base.GetValue(ConditionProperty));
            }

            set
            {
                base.SetValue(ConditionProperty, value);
            }
        }

        public string Rules
        {
            get
            {
                return Conversions.ToString(base.GetValue(RulesProperty));
            }

            set
            {
                base.SetValue(RulesProperty, value);
            }
        }

        public bool Cancel
        {
            get
            {
                return Conversions.ToBoolean(base.GetValue(CancelProperty));
            }

            set
            {
                base.SetValue(CancelProperty, value);
            }
        }

        public bool PickPoints
        {
            get
            {
                return Conversions.ToBoolean(base.GetValue(PickPointsProperty));
            }

            set
            {
                base.SetValue(PickPointsProperty, value);
            }
        }

        private void Window_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            // Throws if the caller has not filled Opts before showing the window. The assignment
            // also fires the first SelChanged request.
            this.SelOpt = this.Opts[0];
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // This applies to every close path, including the commands and the Cancel button.
            // While the flag is true, none of them can close the window.
            if (this.WaitingForRevit)
                e.Cancel = true;
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Tears down in this order: it unbinds the UI, disposes the event so it cannot be
            // raised again, and clears the application-level reference to the handler holder.
            base.DataContext = null;
            this.m_ExEvent.Dispose();
            this.m_ExEvent = null;
            this.m_Handler = null;
            ExtApp.thisApp.SelPropertyOpt = null;
        }

        /// <summary>
        /// Unlike a selection change or a removal, this leaves WaitingForRevit unchanged, so the
        /// window can still be closed while the edit request is pending.
        /// </summary>
        private void EditOption(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug("CopyDialog.EditOption");
            this.m_Handler.request = SelPropertyOptRequest.ShowEditDialog;
            this.m_ExEvent.Raise();
        }

        private void Cancel_Click(System.Object sender, System.Windows.RoutedEventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Each get builds a new RelayCommand. A binding reads it once, so every button keeps its
        /// own instance.
        /// </summary>
        public ICommand OkCommand
        {
            get
            {
                return new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
            }
        }

        private bool OkCommand_CanExecute(object obj)
        {
            // Enabled unless all three offsets are exactly zero. For example, 0/0/0 disables the
            // button, while 0/0/-1 enables it.
            if (!(X.UserInputTypeDouble == 0d && Y.UserInputTypeDouble == 0d && Z.UserInputTypeDouble == 0d))
                return true;
            return false;
        }

        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug("CopyDialog.OkCommand_Execute");
            // Setting DialogResult requires a window opened with ShowDialog and already closes it;
            // the Close call that follows is redundant. valuesSaved is set after the close, but
            // the caller only reads it once ShowDialog returns.
            this.DialogResult = true;
            this.Close();
            valuesSaved = true;
        }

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

        /// <summary>
        /// Sets the Cancel flag without assigning DialogResult, so ShowDialog returns false.
        /// </summary>
        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug("CopyDialog.CancelCommand_Execute");
            this.Cancel = true;
            this.Close();
        }

        public ICommand Ok2Command
        {
            get
            {
                return new RelayCommand(Ok2Command_Execute, Ok2Command_CanExecute);
            }
        }

        /// <summary>
        /// Uses the same zero-offset rule as OkCommand.
        /// </summary>
        private bool Ok2Command_CanExecute(object obj)
        {
            if (!(X.UserInputTypeDouble == 0d && Y.UserInputTypeDouble == 0d && Z.UserInputTypeDouble == 0d))
                return true;
            return false;
        }

        /// <summary>
        /// Behaves like OkCommand_Execute but leaves valuesSaved false. The caller can therefore
        /// tell the two OK paths apart.
        /// </summary>
        private void Ok2Command_Execute(object obj)
        {
            Logger.LogDebug("CopyDialog.Ok2Command_Execute");
            this.DialogResult = true;
            this.Close();
        }

        public ICommand Cancel2Command
        {
            get
            {
                return new RelayCommand(Cancel2Command_Execute, Cancel2Command_CanExecute);
            }
        }

        private bool Cancel2Command_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Closes without setting any flag, so the caller cannot tell this apart from closing the
        /// window by its title bar.
        /// </summary>
        private void Cancel2Command_Execute(object obj)
        {
            Logger.LogDebug("CopyDialog.Cancel2Command_Execute");
            this.Close();
        }

        public ICommand PickPointsCommand
        {
            get
            {
                return new RelayCommand(PickPointsCommand_Execute, PickPointsCommand_CanExecute);
            }
        }

        private bool PickPointsCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// The flag tells the caller to start picking points after the dialog has gone. Closing is
        /// still blocked if a Revit request is pending.
        /// </summary>
        private void PickPointsCommand_Execute(object obj)
        {
            Logger.LogDebug("CopyDialog.PickPointsCommand_Execute");
            this.PickPoints = true;
            this.Close();
        }

        public ICommand DeleteCommand
        {
            get
            {
                return new RelayCommand(DeleteCommand_Execute, DeleteCommand_CanExecute);
            }
        }

        /// <summary>
        /// Disabled only when the first condition has an empty rule. An option with no conditions
        /// can be deleted. This assumes SelOpt is already set, which Window_Loaded ensures.
        /// </summary>
        private bool DeleteCommand_CanExecute(object obj)
        {
            if (SelOpt.Conditions.Count > 0 && string.IsNullOrEmpty(SelOpt.Conditions[0].Rule))
                return false;
            return true;
        }

        private void DeleteCommand_Execute(object obj)
        {
            Logger.LogDebug("CopyDialog.DeleteCommand_Execute");
            // The prompt shows the element count of the selected option. Answering No changes
            // nothing and sends no request.
            if (MessageBox.Show("Remove Property Option from (" + Conversions.ToString(SelOpt.Elems.Count) + ") object(s)?", "Remove Property Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                // Blocks closing until the removal has been processed on Revit's side.
                this.WaitingForRevit = true;
                this.m_Handler.request = SelPropertyOptRequest.RemoveOpt;
                this.m_ExEvent.Raise();
            }
        }

        /// <summary>
        /// The document is used only to build the three unit view models. InitializeComponent runs
        /// first so that the XAML elements exist before values are assigned.
        /// </summary>
        public CopyDialog(Autodesk.Revit.DB.View _view, Autodesk.Revit.DB.Document _doc)
        {
            valuesSaved = false;
            InitializeComponent();
            ActiveView = _view;
            // The collections start empty. The caller must fill Opts before the window loads.
            this.Opts = new ObservableCollection<PropertyOpt>();
            this.TransformOpts = new ObservableCollection<TransformOpt>();
            this.ScopeBoxOpts = new ObservableCollection<ScopeBoxOpt>();
            this.ObjectOpts = new ObservableCollection<ObjectOpt>();
            this.TextOpts = new ObservableCollection<TextOpt>();
            this.X = new UnitViewModel(_doc, null);
            this.Y = new UnitViewModel(_doc, null);
            this.Z = new UnitViewModel(_doc, null);
            // Binding to itself lets the XAML reach the dependency properties above by name.
            this.DataContext = this;
        }

        private void TextBox_PreviewTextInput(System.Object sender, System.Windows.Input.TextCompositionEventArgs e)
        {
            // This is null once Window_Closed has cleared DataContext, so late input is ignored.
            var viewModel = this.DataContext as CopyDialog;
            if (viewModel is null)
                return;
            // The restriction applies only under imperial display units. Under other unit systems,
            // any text is passed through to the box.
            if (viewModel.X.doc.DisplayUnitSystem == DisplayUnit.IMPERIAL)
                InputValidationHelper.RestrictToIntegerInput(RuntimeHelpers.GetObjectValue(sender), e);
        }
    }
}
