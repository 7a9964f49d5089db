/*
 * Edits one IntAutoDimLine either as a modal dialog, where Save and Close just set DialogResult,
 * or as a modeless window that asks Revit to act through an ExternalEvent. In the modeless mode
 * each action writes a request code into m_Handler, sets WaitingForRevit, and raises m_ExEvent.
 * The Save command's CanExecute compares the edited line with OriginalIntAutoDimLine to keep
 * IsDirty current and enforces the offset-line versus exterior-orientation rules. Closing with the
 * window's X is intercepted and sent through SaveAndClose, which offers to save when the line is
 * dirty. Window_Closed then disposes the external event and clears the application's reference to
 * this window.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Collections.ObjectModel;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Helpers;

namespace GarbeRen.Revit.Views
{
    public partial class EditIntAutoDimLine : Window
    {


        /// <summary>
        /// Neither is assigned in this class; every modeless action sets m_Handler.request and then
        /// raises m_ExEvent, so both must be set before the window is used modelessly.
        /// </summary>
        public EditIntAutoDimLineHandler m_Handler;
        public ExternalEvent m_ExEvent;

        public View ActiveView;

        #region IsModalDialog
        /// <summary>
        /// Chooses between the DialogResult path and the ExternalEvent path in Loaded, Closing,
        /// Closed, Save and Close.
        /// </summary>
        public static readonly DependencyProperty IsModalDialogProperty =
            DependencyProperty.Register("IsModalDialog", typeof(Boolean), typeof(EditIntAutoDimLine));

        public Boolean IsModalDialog
        {
            get { return (Boolean)GetValue(IsModalDialogProperty); }
            set { SetValue(IsModalDialogProperty, value); }
        }
        #endregion

        /// <summary>
        /// True while no close has been started by SaveAndClose; SaveAndClose sets it false so that
        /// the next Closing event is let through.
        /// </summary>
        public Boolean RedXClose = true;
        /// <summary>
        /// Recomputed only in SaveCommand_CanExecute, so SaveAndClose reads the value from the most
        /// recent command requery.
        /// </summary>
        public Boolean IsDirty = false;

        #region WaitingForRevit
        /// <summary>
        /// Set true before each request that needs Revit to finish; while it is true, the modeless
        /// window refuses to close.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty =
            DependencyProperty.Register("WaitingForRevit", typeof(Boolean), typeof(EditIntAutoDimLine));

        public Boolean WaitingForRevit
        {
            get { return (Boolean)GetValue(WaitingForRevitProperty); }
            set { SetValue(WaitingForRevitProperty, value); }
        }
        #endregion

        #region ErrorMessage
        public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register("ErrorMessage", typeof(String), typeof(EditIntAutoDimLine));

        public String ErrorMessage
        {
            get { return (String)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }
        #endregion

        #region IntAutoDimLine
        public static readonly DependencyProperty IntAutoDimLineProperty =
            DependencyProperty.Register("IntAutoDimLine", typeof(IntAutoDimLine), typeof(EditIntAutoDimLine));

        public IntAutoDimLine IntAutoDimLine
        {
            get { return (IntAutoDimLine)GetValue(IntAutoDimLineProperty); }
            set { SetValue(IntAutoDimLineProperty, value); }
        }
        #endregion

        /// <summary>
        /// Baseline that the dirty check compares against, field by field, for the dimension line
        /// id, the offset line id and the exterior orientation.
        /// </summary>
        public IntAutoDimLine OriginalIntAutoDimLine;

        #region ExteriorOrientations
        /// <summary>
        /// Holds one EnumModel per Orientation member, pairing its name with its integer value for
        /// the selection list.
        /// </summary>
        public static readonly DependencyProperty ExteriorOrientationsProperty =
            DependencyProperty.Register("ExteriorOrientations", typeof(ObservableCollection<EnumModel>), typeof(EditIntAutoDimLine));

        public ObservableCollection<EnumModel> ExteriorOrientations
        {
            get { return (ObservableCollection<EnumModel>)GetValue(ExteriorOrientationsProperty); }
            set { SetValue(ExteriorOrientationsProperty, value); }
        }
        #endregion

        #region SelExteriorOrientation
        public static readonly DependencyProperty SelExteriorOrientationProperty =
            DependencyProperty.Register("SelExteriorOrientation", typeof(EnumModel), typeof(EditIntAutoDimLine), new FrameworkPropertyMetadata(OnSelExteriorOrientationChanged));

        public EnumModel SelExteriorOrientation
        {
            get { return (EnumModel)GetValue(SelExteriorOrientationProperty); }
            set { SetValue(SelExteriorOrientationProperty, value); }
        }

        /// <summary>
        /// Copies the chosen entry's integer value back into IntAutoDimLine as an Orientation, so
        /// the model follows the selection list.
        /// </summary>
        private static void OnSelExteriorOrientationChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            EditIntAutoDimLine window = (EditIntAutoDimLine)d;
            window.IntAutoDimLine.ExteriorOrientation = (Orientation)window.SelExteriorOrientation.Value;
        }
        #endregion

        public EditIntAutoDimLine(View v)
        {
            InitializeComponent();
            ActiveView = v;
            // Both start as fresh default objects and so compare as equal, which keeps Save
            // disabled until something changes.
            IntAutoDimLine = new IntAutoDimLine();
            OriginalIntAutoDimLine = new IntAutoDimLine();
            this.ExteriorOrientations = new ObservableCollection<EnumModel>();
            foreach (var value in Enum.GetValues(typeof(Orientation)))
            {
                EnumModel em = new EnumModel(value.ToString(), (int)value);
                this.ExteriorOrientations.Add(em);
            }
            this.DataContext = this;
        }

        private void RefreshLabels()
        {
            Logger.LogDebug($"{nameof(EditIntAutoDimLine)}.{nameof(RefreshLabels)}", null);
            // Marking the window as waiting keeps it from closing until the refresh has been
            // handled.
            WaitingForRevit = true;
            m_Handler.request = EditIntAutoDimLineRequest.RefreshLabels;
            m_ExEvent.Raise();
        }

        /// <summary>
        /// Only the modeless window asks Revit to refresh labels when it opens.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            if (IsModalDialog == false)
            {
                RefreshLabels();
            }
        }

        /// <summary>
        /// Modeless closes fall into three cases: refused while waiting for Revit; refused and sent
        /// through SaveAndClose when the close was not started by SaveAndClose; otherwise allowed.
        /// Modal closes are never blocked here.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (IsModalDialog == false)
            {
                if (WaitingForRevit == true)
                {
                    e.Cancel = true;
                }
                else if (RedXClose)
                {
                    e.Cancel = true;
                    SaveAndClose();
                }
            }
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Clearing DataContext detaches the bindings before the external event objects are
            // released.
            this.DataContext = null;
            if (IsModalDialog == false)
            {
                m_ExEvent.Dispose();
                m_ExEvent = null;
                m_Handler = null;
                ExtApp.thisApp.EditIntAutoDimLine = null;
            }
        }

        private void SaveAndClose()
        {
            Logger.LogDebug($"{nameof(EditIntAutoDimLine)}.{nameof(SaveAndClose)}", null);
            // Cleared first so that the close which follows the handler's work is not caught again
            // by Window_Closing.
            RedXClose = false;
            if (IsDirty == true)
            {
                // Only the Yes answer marks the window as waiting; the No answer and the clean
                // case send a plain Close request without it.
                MessageBoxResult msgResult = MessageBox.Show("Save changes to Interior Dimension Line?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question);
                if (msgResult == MessageBoxResult.Yes)
                {
                    WaitingForRevit = true;
                    m_Handler.request = EditIntAutoDimLineRequest.SaveAndClose;
                    m_ExEvent.Raise();
                }
                else
                {
                    m_Handler.request = EditIntAutoDimLineRequest.Close;
                    m_ExEvent.Raise();
                }
            }
            else
            {
                m_Handler.request = EditIntAutoDimLineRequest.Close;
                m_ExEvent.Raise();
            }
        }

        private void SelectOffsetLine_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(EditIntAutoDimLine)}.{nameof(SelectOffsetLine_Click)}", null);
            WaitingForRevit = true;
            m_Handler.request = EditIntAutoDimLineRequest.SelectOffsetLine;
            m_ExEvent.Raise();
        }

        private void Remove_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(EditIntAutoDimLine)}.{nameof(Remove_Click)}", null);
            // Asks for confirmation before requesting removal; answering No leaves everything
            // unchanged.
            MessageBoxResult msgResult = MessageBox.Show("Are you sure you would like to remove Interior Auto Dimension data from line(s)?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question);
            if (msgResult == MessageBoxResult.Yes)
            {
                WaitingForRevit = true;
                m_Handler.request = EditIntAutoDimLineRequest.RemoveAll;
                m_ExEvent.Raise();
            }
        }

        private void btnPickAnother_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(EditIntAutoDimLine)}.{nameof(btnPickAnother_Click)}", null);
            WaitingForRevit = true;
            // Sends a request to pick a different dimension line in Revit; WaitingForRevit blocks
            // closing until that request has been handled.
            m_Handler.request = EditIntAutoDimLineRequest.SelectDimensionLine;
            m_ExEvent.Raise();
        }

        #region RemoveOffsetLineCommand
        public ICommand RemoveOffsetLineCommand
        {
            get { return new RelayCommand(o => RemoveOffsetLineCommand_Execute((ObjectOpt)o), RemoveOffsetLineCommand_CanExecute); }
        }
        private Boolean RemoveOffsetLineCommand_CanExecute(object obj)
        {
            // Removal is enabled only when an offset line is set to a real element id.
            if (IntAutoDimLine.OffsetLineId != null && IntAutoDimLine.OffsetLineId != ElementId.InvalidElementId)
                return true;
            else
                return false;
        }
        private void RemoveOffsetLineCommand_Execute(ObjectOpt oo)
        {
            Logger.LogDebug($"{nameof(EditIntAutoDimLine)}.{nameof(RemoveOffsetLineCommand_Execute)}", null);
            WaitingForRevit = true;
            m_Handler.request = EditIntAutoDimLineRequest.RemoveOffsetLine;
            m_ExEvent.Raise();
        }
        #endregion

        #region SaveCommand
        public ICommand SaveCommand
        {
            get { return new RelayCommand(o => SaveCommand_Execute(o), SaveCommand_CanExecute); }
        }
        /// <summary>
        /// Has a side effect: besides enabling Save, it updates IsDirty and ErrorMessage every time
        /// WPF requeries the command.
        /// </summary>
        private Boolean SaveCommand_CanExecute(object obj)
        {

            // Detect Dirty
            if (OriginalIntAutoDimLine.DimensionLineId != IntAutoDimLine.DimensionLineId
                || OriginalIntAutoDimLine.OffsetLineId != IntAutoDimLine.OffsetLineId
                || OriginalIntAutoDimLine.ExteriorOrientation != (Orientation)SelExteriorOrientation.Value)
            {
                IsDirty = true;
            }
            else
            {
                IsDirty = false;
            }

            // Validate
            if (IntAutoDimLine.OffsetLineId != null && IntAutoDimLine.OffsetLineId != ElementId.InvalidElementId && IntAutoDimLine.ExteriorOrientation != Orientation.None)
            {
                ErrorMessage = "Interior Dimesnions assigned to Exterior cannot have an Offset Line.";
                return false;
            }
            else if (IntAutoDimLine.IsSpline && (IntAutoDimLine.OffsetLineId == null || IntAutoDimLine.OffsetLineId == ElementId.InvalidElementId) && IntAutoDimLine.ExteriorOrientation == Orientation.None)
            {
                ErrorMessage = "Warning: Spline Dimension Lines must be assigned an Offset Line or Exterior Orientation.";
                return false;
            }
            ErrorMessage = "";
            
            // Save is enabled only when the line is both valid and changed from the original.
            if (IsDirty == true)
                return true;
            else
                return false;

        }
        private void SaveCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(EditIntAutoDimLine)}.{nameof(SaveCommand_Execute)}", null);
            // A modal dialog hands the result back to its caller, while the modeless window asks
            // Revit to save and stays open.
            if (IsModalDialog == true)
            {
                this.DialogResult = true;
                this.Close();
            }
            else
            {
                WaitingForRevit = true;
                m_Handler.request = EditIntAutoDimLineRequest.Save;
                m_ExEvent.Raise();
            }
        }
        #endregion

        #region CloseCommand
        public ICommand CloseCommand
        {
            get { return new RelayCommand(o => CloseCommand_Execute((ObjectOpt)o), CloseCommand_CanExecute); }
        }
        private Boolean CloseCommand_CanExecute(object obj)
        {
            return true;
        }
        private void CloseCommand_Execute(ObjectOpt oo)
        {
            Logger.LogDebug($"{nameof(EditIntAutoDimLine)}.{nameof(CloseCommand_Execute)}", null);
            // A modal close returns false without saving, while a modeless close goes through the
            // save prompt in SaveAndClose.
            if (IsModalDialog == true)
            {
                DialogResult = false;
                Close();
            }
            else
            {
                SaveAndClose();
            }
        }
        #endregion
    }
}
