/*
 * Edits an IntAutoDimLine in a window that works in two modes chosen by IsModalDialog. As a modal
 * dialog, Save and Close only set DialogResult and close. When modeless, every action that touches
 * the Revit model sets WaitingForRevit, stores a request code on m_Handler and raises m_ExEvent,
 * so the work runs later through the external event; closing is refused while WaitingForRevit is
 * true, and nothing in this class clears it. Save is enabled only when the edit differs from
 * OriginalIntAutoDimLine and passes the offset-line and orientation rules, and the same check
 * keeps IsDirty, which decides whether closing asks to save. The caller must supply m_Handler,
 * m_ExEvent and the original snapshot.
 */
using System.Windows;
using System.Windows.Controls;

using Autodesk.Revit.DB;

using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

using System;
using System.Windows.Input;
using System.Collections.ObjectModel;

namespace GarbeRen.Revit.Views
{
  /// <summary>
  /// Interaction logic for EditIntAutoDimLine.xaml
  /// </summary>
  public partial class EditIntAutoDimLine : Window
  {
    /// <summary>
    /// Each request code is written here just before m_ExEvent.Raise().
    /// </summary>
    public EditIntAutoDimLineHandler m_Handler;
    public Autodesk.Revit.UI.ExternalEvent m_ExEvent;
    public Autodesk.Revit.DB.View ActiveView;

    /// <summary>
    /// Disables the red x close if this true.
    /// </summary>
    public bool RedXClose = true;

    /// <summary>
    /// Recomputed only by SaveCommand_CanExecute, so it holds the result of the last Save
    /// availability check.
    /// </summary>
    public bool IsDirty = false;


    /// <summary>
    /// Store original IntAutoDimLine for editing
    /// </summary>
    public IntAutoDimLine OriginalIntAutoDimLine;


    #region IsModalDialog
    public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register(
      "IsModalDialog", typeof(bool), typeof(EditIntAutoDimLine));
    public bool IsModalDialog
    {
      get { return (bool)GetValue(IsModalDialogProperty); }
      set { SetValue(IsModalDialogProperty, value); }
    }
    #endregion

    #region WaitingForRevit
    /// <summary>
    /// Set true whenever a request is raised; while true, Window_Closing refuses to close the
    /// modeless window.
    /// </summary>
    public static readonly DependencyProperty WaitingForRevitProperty =
      DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditIntAutoDimLine));
    public bool WaitingForRevit
    {
      get { return (bool)GetValue(WaitingForRevitProperty); }
      set {
        SetValue(WaitingForRevitProperty, value);
      }
    }
    #endregion

    public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register(
      "ErrorMessage", typeof(string), typeof(EditIntAutoDimLine));
    public string ErrorMessage
    {
      get { return (string)GetValue(ErrorMessageProperty); }
      set { SetValue(ErrorMessageProperty, value); }
    }

    #region Properties

    public static readonly DependencyProperty IntAutoDimLineProperty = DependencyProperty.Register(
      "IntAutoDimLine", typeof(IntAutoDimLine), typeof(EditIntAutoDimLine));
    public IntAutoDimLine IntAutoDimLine
    {
      get { return (IntAutoDimLine)GetValue(IntAutoDimLineProperty); }
      set { SetValue(IntAutoDimLineProperty, value); }
    }

    public static readonly DependencyProperty ExteriorOrientationsProperty = DependencyProperty.Register(
      "ExteriorOrientations", typeof(ObservableCollection<EnumModel>), typeof(EditIntAutoDimLine));
    public ObservableCollection<EnumModel> ExteriorOrientations
    {
      get { return (ObservableCollection<EnumModel>)GetValue(ExteriorOrientationsProperty); }
      set { SetValue(ExteriorOrientationsProperty, value); }
    }

    public static readonly DependencyProperty SelExteriorOrientationProperty = DependencyProperty.Register(
      "SelExteriorOrientation", typeof(EnumModel), typeof(EditIntAutoDimLine)
      , new FrameworkPropertyMetadata(new PropertyChangedCallback(OnSelExteriorOrientationChanged)));
    public EnumModel SelExteriorOrientation
    {
      get { return (EnumModel)GetValue(SelExteriorOrientationProperty); }
      set { SetValue(SelExteriorOrientationProperty, value); }
    }
    /// <summary>
    /// Copies the chosen enum value into IntAutoDimLine.ExteriorOrientation. This needs
    /// IntAutoDimLine to be set first, as the constructor does, and a non-null new selection.
    /// </summary>
    private static void OnSelExteriorOrientationChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      var _this = (EditIntAutoDimLine)d;
      _this.IntAutoDimLine.ExteriorOrientation = (Orientation)_this.SelExteriorOrientation.Value;
    }

    #endregion


    #region Events
    private void RefreshLabels()
    {
      Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");

      WaitingForRevit = true;
      m_Handler.request = EditIntAutoDimLineRequest.RefreshLabels;
      m_ExEvent.Raise();
    }

    /// <summary>
    /// Only the modeless window asks for labels on load; a modal dialog raises no external event
    /// here.
    /// </summary>
    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
      if (!IsModalDialog) RefreshLabels();
    }
    private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
    {
      if (!IsModalDialog)
      {
        // While a request is pending, the window refuses to close so the handler never works on a
        // closed window.
        if (WaitingForRevit)
        {
          e.Cancel = true;
          return;
        }
        // The close is cancelled here, and SaveAndClose raises a request instead. Because it sets
        // RedXClose false, a later Close call is not diverted again.
        if (RedXClose)
        {
          e.Cancel = true;
          SaveAndClose();
        }
      }
    }
    /// <summary>
    /// The modeless window disposes its external event and clears the application's reference to
    /// it, so a new window can be opened afterwards.
    /// </summary>
    private void Window_Closed(object sender, EventArgs e)
    {
      DataContext = null;

      if (!IsModalDialog)
      {
        m_ExEvent.Dispose();
        m_ExEvent = null;
        m_Handler = null;
        ExtApp.thisApp.EditIntAutoDimLine = null;
      }
    }

    /// <summary>
    /// The prompt appears only when IsDirty is true. Answering Yes raises SaveAndClose and waits
    /// for Revit. Answering No, or having no changes, raises Close without setting WaitingForRevit.
    /// </summary>
    private void SaveAndClose()
    {
      Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");

      RedXClose = false;
      if (IsDirty && MessageBox.Show("Save changes to Interior Dimension Line?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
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

    private void SelectOffsetLine_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");

      WaitingForRevit = true;
      m_Handler.request = EditIntAutoDimLineRequest.SelectOffsetLine;
      m_ExEvent.Raise();
    }

    private void Remove_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");

      // Only Yes raises the RemoveAll request; any other answer returns without change.
      switch (MessageBox.Show("Are you sure you would like to remove Interior Auto Dimension data from line(s)?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question))
      {
        case MessageBoxResult.Yes:
          WaitingForRevit = true;
          m_Handler.request = EditIntAutoDimLineRequest.RemoveAll;
          m_ExEvent.Raise();
          break;
        default:
          return;
      }
    }

    private void btnPickAnother_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");

      WaitingForRevit = true;
      m_Handler.request = EditIntAutoDimLineRequest.SelectDimensionLine;
      m_ExEvent.Raise();
    }
    #endregion

    #region Commands
    public ICommand RemoveOffsetLineCommand
    {
      get { return new RelayCommand(o => RemoveOffsetLineCommand_Execute((ObjectOpt)o), RemoveOffsetLineCommand_CanExecute); }
    }
    /// <summary>
    /// Enabled only while an offset line is assigned, meaning not null and not InvalidElementId.
    /// </summary>
    private bool RemoveOffsetLineCommand_CanExecute(Object obj)
    {
      if (IntAutoDimLine.OffsetLineId != null
        && IntAutoDimLine.OffsetLineId != ElementId.InvalidElementId)
        return true;
      return false;
    }
    private void RemoveOffsetLineCommand_Execute(ObjectOpt oo)
    {
      Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");

      WaitingForRevit = true;
      m_Handler.request = EditIntAutoDimLineRequest.RemoveOffsetLine;
      m_ExEvent.Raise();
    }

    public ICommand SaveCommand
    {
      get { return new RelayCommand(SaveCommand_Execute, SaveCommand_CanExecute); }
    }
    private bool SaveCommand_CanExecute(Object obj)
    {
      // Compares dimension line, offset line and orientation with the original. For example,
      // changing only the offset line makes IsDirty true, and setting it back makes it false. This
      // reads SelExteriorOrientation.Value, so a selection must already be bound.
      if (OriginalIntAutoDimLine.DimensionLineId != IntAutoDimLine.DimensionLineId
        || OriginalIntAutoDimLine.OffsetLineId != IntAutoDimLine.OffsetLineId
        || (int)OriginalIntAutoDimLine.ExteriorOrientation != this.SelExteriorOrientation.Value ) IsDirty = true;
      else
      {
        IsDirty = false;
      }


      // Example: an offset line is set and the orientation is anything but None, so Save is
      // disabled with this message.
      if (IntAutoDimLine.OffsetLineId != null
        && IntAutoDimLine.OffsetLineId != ElementId.InvalidElementId
        && IntAutoDimLine.ExteriorOrientation != Orientation.None)
      {
        ErrorMessage = "Interior Dimesnions assigned to Exterior cannot have an Offset Line.";
        return false;
      }
      // Example: a spline line with no offset line and orientation None, so Save is disabled until
      // one of the two is given.
      if (IntAutoDimLine.IsSpline
        && (IntAutoDimLine.OffsetLineId == null
        || IntAutoDimLine.OffsetLineId == ElementId.InvalidElementId)
        && IntAutoDimLine.ExteriorOrientation == Orientation.None)
      {
        ErrorMessage = "Warning: Spline Dimension Lines must be assigned an Offset Line or Exterior Orientation.";
        return false;
      }
      else
      {
        ErrorMessage = "";
      }
      // When the rules pass but nothing differs from the original, Save stays disabled with an
      // empty message.
      if (IsDirty) return true;
      return false;
    }
    private void SaveCommand_Execute(Object obj)
    {
      Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");

      // A modal caller reads the edited IntAutoDimLine after DialogResult is true. The modeless
      // window asks the handler to save instead.
      if (IsModalDialog)
      {
        DialogResult = true;
        Close();
      }
      else
      {
        WaitingForRevit = true;
        m_Handler.request = EditIntAutoDimLineRequest.Save;
        m_ExEvent.Raise();
      }
    }

    public ICommand CloseCommand
    {
      get { return new RelayCommand(o => CloseCommand_Execute((ObjectOpt)o), CloseCommand_CanExecute); }
    }
    private bool CloseCommand_CanExecute(Object obj)
    {
      return true;
    }
    private void CloseCommand_Execute(ObjectOpt oo)
    {
      Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");

      // In modeless use, closing goes through SaveAndClose, which may ask about unsaved changes.
      if (IsModalDialog)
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


    /// <summary>
    /// Builds one EnumModel per Orientation value, holding its name and integer value, for the
    /// orientation list. SelExteriorOrientation is left unset here.
    /// </summary>
    public EditIntAutoDimLine(Autodesk.Revit.DB.View v)
    {
      InitializeComponent();
      ActiveView = v;

      IntAutoDimLine = new IntAutoDimLine();
      OriginalIntAutoDimLine = new IntAutoDimLine();

      ExteriorOrientations = new ObservableCollection<EnumModel>();
      foreach (Orientation O in Enum.GetValues(typeof(Orientation)))
      {
        var Temp = new EnumModel(O.ToString(), (int)O);
        ExteriorOrientations.Add(Temp);
      }

      DataContext = this;
    }



  }
}
