/*
 * Edits one transform option against a baseline copy. The option is a list of conditions, each
 * pairing a rule with translate, rotate, mirror and copy settings. SaveCommand_CanExecute is the
 * hub: on each evaluation it clears dead plane references, compares the edited option with
 * OriginalOpt to set IsDirty, and validates every condition to set IsValid and ErrorMessage;
 * SaveAndClose later reads those flags. As a modal dialog the window reports through DialogResult.
 * As a modeless window, actions go to Revit as requests stored on EditOpt.m_Handler and run by
 * raising EditOpt.m_ExEvent, with WaitingForRevit set while a request is pending, closing is
 * blocked while waiting, and the red X is turned into the save prompt.
 */
#region

using System;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Binding = System.Windows.Data.Binding;
using Window = System.Windows.Window;

#endregion

namespace GarbeRen.Revit.Views;

/// <summary>
///     Interaction logic for EditTransformOpt.xaml
/// </summary>
public partial class EditTransformOpt
{
    /// <summary>
    /// Dependency properties back the values the XAML binds to, and the constructor makes the
    /// window its own DataContext so those bindings resolve here.
    /// </summary>
    public static readonly DependencyProperty IsModalDialogProperty =
        DependencyProperty.Register(nameof(IsModalDialog), typeof (bool), typeof (EditTransformOpt));

    public View ActiveView;

    public static readonly DependencyProperty WaitingForRevitProperty =
        DependencyProperty.Register(nameof(WaitingForRevit), typeof (bool), typeof (EditTransformOpt));

    public static readonly DependencyProperty ErrorMessageProperty =
        DependencyProperty.Register(nameof(ErrorMessage), typeof (string), typeof (EditTransformOpt));

    public static readonly DependencyProperty SelElemCountProperty =
        DependencyProperty.Register(nameof(SelElemCount), typeof (int), typeof (EditTransformOpt));

    public static readonly DependencyProperty EditOptProperty =
        DependencyProperty.Register(nameof(EditOpt), typeof (TransformOpt), typeof (EditTransformOpt));

    /// <summary>
    /// Path handed to OptRule whenever a rule is parsed, validated or rewritten; the constructor
    /// does not assign it, so it is set from outside the class.
    /// </summary>
    public string lspecFile;

    public static readonly DependencyProperty SelCondProperty =
        DependencyProperty.Register(nameof(SelCond), typeof (TransformOptCond), typeof (EditTransformOpt));

    // modeless dialog - if true, window has been closed with red X and we need to save and exit
    public bool RedXClose;
    /// <summary>
    /// IsDirty and IsValid are recomputed on each evaluation of SaveCommand_CanExecute, and
    /// SaveAndClose reads these cached values instead of recomputing them.
    /// </summary>
    public bool IsDirty;
    public bool IsValid;
    /// <summary>
    /// Baseline for the dirty check: a second TransformOpt built from the same document and
    /// compared condition by condition with EditOpt.
    /// </summary>
    public TransformOpt OriginalOpt;

    public bool IsModalDialog
    {
        get => (bool)GetValue(IsModalDialogProperty);
        set => SetValue(IsModalDialogProperty, value);
    }

    public bool WaitingForRevit
    {
        get => (bool)GetValue(WaitingForRevitProperty);
        set => SetValue(WaitingForRevitProperty, value);
    }

    public string ErrorMessage
    {
        get => (string)GetValue(ErrorMessageProperty);
        set => SetValue(ErrorMessageProperty, value);
    }

    public int SelElemCount
    {
        get => (int)GetValue(SelElemCountProperty);
        set => SetValue(SelElemCountProperty, value);
    }

    public TransformOpt EditOpt
    {
        get => (TransformOpt)GetValue(EditOptProperty);
        set => SetValue(EditOptProperty, value);
    }

    public TransformOptCond SelCond
    {
        get => (TransformOptCond)GetValue(SelCondProperty);
        set => SetValue(SelCondProperty, value);
    }

    public Document doc;

    private void RefreshLabels()
    {
        Logger.LogDebug($"{nameof(EditTransformOpt)}.{nameof(RefreshLabels)}");
        // Marks a request as pending; while this is true, Window_Closing cancels every close
        // attempt.
        WaitingForRevit = true;
        // Clears any condition left on the handler by an earlier request before the new request is
        // set and the event raised.
        EditOpt.m_Handler.cond = null;
        EditOpt.m_Handler.request = EditTransOptRequest.RefreshLabels;
        EditOpt.m_ExEvent.Raise();
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        // Only the modeless window asks Revit for a label refresh when it loads.
        if (!IsModalDialog)
            RefreshLabels();
    }

    private void Window_Closing(object sender, CancelEventArgs e)
    {
        if (!IsModalDialog)
        {
            // Refusing the close here keeps Window_Closed from disposing m_ExEvent and nulling
            // m_Handler while a request is still pending.
            if (WaitingForRevit)
            {
                e.Cancel = true;
                return;
            }

            // A close that did not come through SaveAndClose still has RedXClose true, so it is
            // cancelled and turned into the save-or-close flow instead.
            if (RedXClose)
            {
                e.Cancel = true;
                SaveAndClose();
            }
        }
    }

    private void Window_Closed(object sender, EventArgs e)
    {
        // Detaching the DataContext drops the bindings to this window's properties.
        DataContext = null;
        if (!IsModalDialog)
        {
            // For the modeless window, the external event is disposed, and the handler and the
            // application's reference to this window are cleared once it is gone.
            EditOpt.m_ExEvent.Dispose();
            EditOpt.m_ExEvent = null;
            EditOpt.m_Handler = null;
            ExtApp.thisApp.EditTransformOpt = null;
        }
    }

    private void SaveAndClose()
    {
        Logger.LogDebug($"{nameof(EditTransformOpt)}.{nameof(SaveAndClose)}");
        // Cleared first so that a later close of this window passes through Window_Closing instead
        // of being cancelled and routed back here.
        RedXClose = false;
        // The prompt appears only if the last evaluation found the option both changed and valid;
        // a changed but invalid option is closed without saving.
        if (IsDirty && IsValid && MessageBox.Show("Save changes to Transform Option?", "Save?", MessageBoxButton.YesNo,
                MessageBoxImage.Question) == MessageBoxResult.Yes)
        {
            // convert rule string to token list back to rule string as needed
            foreach (var cs in EditOpt.Conditions)
            {
                // Each rule is parsed with lspecFile and rewritten from its tokens, so the stored
                // text is the form OptRule produces.
                var o = new OptRule(lspecFile, cs.Rule);
                cs.Rule = o.GetRuleString();
            }

            WaitingForRevit = true;
            EditOpt.m_Handler.cond = null;
            EditOpt.m_Handler.request = EditTransOptRequest.SaveAndClose;
            EditOpt.m_ExEvent.Raise();
        }
        else
        {
            // No changes, an invalid option or a "No" answer all end in a plain Close request;
            // unlike the save path, WaitingForRevit is not set here.
            EditOpt.m_Handler.cond = null;
            EditOpt.m_Handler.request = EditTransOptRequest.Close;
            EditOpt.m_ExEvent.Raise();
        }
    }

    private void btnPickAnotherTransformOption_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(EditTransformOpt)}.{nameof(btnPickAnotherTransformOption_Click)}");
        WaitingForRevit = true;
        // Unlike RefreshLabels, this leaves whatever condition the handler already holds.
        EditOpt.m_Handler.request = EditTransOptRequest.PickAnotherTransformOpt;
        EditOpt.m_ExEvent.Raise();
    }

    public EditTransformOpt(View v, Document document)
    {
        // Starts true so that, for the modeless window, any close not routed through SaveAndClose
        // is treated as the red X.
        RedXClose = true;
        IsDirty = false;
        IsValid = false;
        InitializeComponent();
        ActiveView = v;
        doc = document;
        // EditOpt and OriginalOpt are separate objects from the same document, giving the dirty
        // check a copy the bindings do not edit.
        EditOpt = new TransformOpt(doc);
        OriginalOpt = new TransformOpt(doc);
        // Selects the first condition, so the new TransformOpt is expected to hold at least one.
        SelCond = EditOpt.Conditions[0];
        DataContext = this;
    }

    public ICommand AddCondCommand => new RelayCommand(_ => AddCondCommand_Execute(), AddCondCommand_CanExecute);

    private bool AddCondCommand_CanExecute(object obj)
    {
        return true;
    }

    private void AddCondCommand_Execute()
    {
        Logger.LogDebug($"{nameof(EditTransformOpt)}.{nameof(AddCondCommand_Execute)}");
        // A new condition starts with an empty rule and becomes the selection; Save stays disabled
        // until its rule is filled in, because an empty rule fails validation.
        var cond = new TransformOptCond(EditOpt, doc, "");
        EditOpt.Conditions.Add(cond);
        SelCond = cond;
    }

    public ICommand DelCondCommand => new RelayCommand(obj => DelCondCommand_Execute((TransformOptCond)obj),
        DelCondCommand_CanExecute);

    private bool DelCondCommand_CanExecute(object obj)
    {
        // Deleting is allowed while at least one condition exists; removing the last one leaves an
        // empty list, which SaveCommand_CanExecute handles.
        if (EditOpt.Conditions.Count > 0) return true;

        return false;
    }

    private void DelCondCommand_Execute(TransformOptCond cond)
    {
        Logger.LogDebug($"{nameof(EditTransformOpt)}.{nameof(DelCondCommand_Execute)}");
        EditOpt.Conditions.Remove(cond);
    }

    public ICommand SaveCommand => new RelayCommand(_ => SaveCommand_Execute(), _ => SaveCommand_CanExecute());

    private bool SaveCommand_CanExecute()
    {
        // Case where the original held a single condition with an empty rule and the user deleted
        // it: there is nothing to save, so the option counts as clean and valid and Save stays
        // off.
        if (EditOpt.Conditions.Count < 1 && OriginalOpt.Conditions.Count == 1 &&
            string.IsNullOrEmpty(OriginalOpt.Conditions[0].Rule))
        {
            IsDirty = false;
            IsValid = true;
            ErrorMessage = "";
            return false;
        }

        // Reset invalid elements back to null
        foreach (var cond in EditOpt.Conditions)
        {
            // Both rotation planes are cleared together with RotatePlanesSet when either one is no
            // longer valid, so validation later asks for the rotation axis again.
            if (cond.RotatePlane1 != null && !cond.RotatePlane1.IsValidObject)
            {
                cond.RotatePlane1 = null;
                cond.RotatePlane2 = null;
                cond.RotatePlanesSet = false;
            }

            if (cond.RotatePlane2 != null && !cond.RotatePlane2.IsValidObject)
            {
                cond.RotatePlane1 = null;
                cond.RotatePlane2 = null;
                cond.RotatePlanesSet = false;
            }

            if (cond.MirrorPlane != null && !cond.MirrorPlane.IsValidObject)
            {
                cond.MirrorPlane = null;
                cond.MirrorPlaneSet = false;
            }
        }

        // is dirty?
        var blnChanged = false;
        // Equal counts are compared pairwise by index; any difference in count, such as two
        // conditions against one, is dirty without further checks.
        if (EditOpt.Conditions.Count == OriginalOpt.Conditions.Count)
        {
            for (var i = 0; i <= EditOpt.Conditions.Count - 1; ++i)
            {
                // Rules match ignoring case and surrounding spaces, so " Width > 2" equals "width
                // > 2"; the offsets, flags and angle are compared exactly.
                if (EditOpt.Conditions[i].Rule.ToLower()
                        .Trim() !=
                    OriginalOpt.Conditions[i].Rule.ToLower().Trim()
                    || EditOpt.Conditions[i].Translate != OriginalOpt.Conditions[i].Translate ||
                    EditOpt.Conditions[i].X.UserInputTypeDouble != OriginalOpt.Conditions[i].X.UserInputTypeDouble
                    || EditOpt.Conditions[i].Y.UserInputTypeDouble !=
                    OriginalOpt.Conditions[i].Y.UserInputTypeDouble
                    || EditOpt.Conditions[i].Z.UserInputTypeDouble != OriginalOpt.Conditions[i].Z.UserInputTypeDouble
                    || EditOpt.Conditions[i].Rotate != OriginalOpt.Conditions[i].Rotate ||
                    EditOpt.Conditions[i].RotateAngle != OriginalOpt.Conditions[i].RotateAngle
                    || EditOpt.Conditions[i].Mirror != OriginalOpt.Conditions[i].Mirror ||
                    EditOpt.Conditions[i].Copy != OriginalOpt.Conditions[i].Copy)
                {
                    blnChanged = true;
                    break;
                }

                // A plane counts as changed when only one side has it, when either side's element
                // is no longer valid, or when the element Ids differ. Invalid planes in EditOpt
                // were already nulled above, so the validity check here catches a dead plane in
                // OriginalOpt.
                if (EditOpt.Conditions[i].RotatePlane1 != null && OriginalOpt.Conditions[i].RotatePlane1 != null)
                {
                    if (!EditOpt.Conditions[i].RotatePlane1.IsValidObject ||
                        !OriginalOpt.Conditions[i].RotatePlane1.IsValidObject)
                    {
                        blnChanged = true;
                        break;
                    }

                    if (!EditOpt.Conditions[i].RotatePlane1.Id.Equals(OriginalOpt.Conditions[i].RotatePlane1.Id))
                    {
                        blnChanged = true;
                        break;
                    }
                }
                else if (EditOpt.Conditions[i].RotatePlane1 == null && OriginalOpt.Conditions[i].RotatePlane1 != null)
                {
                    blnChanged = true;
                    break;
                }
                else if (EditOpt.Conditions[i].RotatePlane1 != null && OriginalOpt.Conditions[i].RotatePlane1 == null)
                {
                    blnChanged = true;
                    break;
                }

                if (EditOpt.Conditions[i].RotatePlane2 != null && OriginalOpt.Conditions[i].RotatePlane2 != null)
                {
                    if (!EditOpt.Conditions[i].RotatePlane2.IsValidObject ||
                        !OriginalOpt.Conditions[i].RotatePlane2.IsValidObject)
                    {
                        blnChanged = true;
                        break;
                    }

                    if (!EditOpt.Conditions[i].RotatePlane2.Id.Equals(OriginalOpt.Conditions[i].RotatePlane2.Id))
                    {
                        blnChanged = true;
                        break;
                    }
                }
                else if (EditOpt.Conditions[i].RotatePlane2 == null && OriginalOpt.Conditions[i].RotatePlane2 != null)
                {
                    blnChanged = true;
                    break;
                }
                else if (EditOpt.Conditions[i].RotatePlane2 != null && OriginalOpt.Conditions[i].RotatePlane2 == null)
                {
                    blnChanged = true;
                    break;
                }

                if (EditOpt.Conditions[i].MirrorPlane != null && OriginalOpt.Conditions[i].MirrorPlane != null)
                {
                    if (!EditOpt.Conditions[i].MirrorPlane.IsValidObject ||
                        !OriginalOpt.Conditions[i].MirrorPlane.IsValidObject)
                    {
                        blnChanged = true;
                        break;
                    }

                    if (!EditOpt.Conditions[i].MirrorPlane.Id.Equals(OriginalOpt.Conditions[i].MirrorPlane.Id))
                    {
                        blnChanged = true;
                        break;
                    }
                }
                else if (EditOpt.Conditions[i].MirrorPlane == null && OriginalOpt.Conditions[i].MirrorPlane != null)
                {
                    blnChanged = true;
                    break;
                }
                else if (EditOpt.Conditions[i].MirrorPlane != null && OriginalOpt.Conditions[i].MirrorPlane == null)
                {
                    blnChanged = true;
                    break;
                }
            }

            // When nothing differs, Save is disabled and the error text cleared without running
            // validation.
            if (!blnChanged)
            {
                IsDirty = false;
                IsValid = true;
                ErrorMessage = "";
                return false;
            }

            IsDirty = true;
        }
        else
        {
            IsDirty = true;
        }

        // is valid?
        foreach (var cs in EditOpt.Conditions)
        {
            // Validation stops at the first failing condition, so ErrorMessage reports only that
            // one.
            if (string.IsNullOrEmpty(cs.Rule))
            {
                IsValid = false;
                ErrorMessage = "'Rule' cannot be empty.";
                return false;
            }

            var o = new OptRule(lspecFile, cs.Rule);
            // A non-null result marks where the rule fails, and its DisplayText is quoted in the
            // message.
            var bad = o.ValidRule(lspecFile);
            if (bad != null)
            {
                IsValid = false;
                ErrorMessage = $"Rule error near ' {bad.DisplayText} '";
                return false;
            }

            if (cs.Translate == false && cs.Rotate == false && cs.Mirror == false)
            {
                IsValid = false;
                ErrorMessage = "Please set a transform action.";
                return false;
            }

            // At least one offset must be nonzero: X=0, Y=0, Z=5 passes, while all three zero
            // fails.
            if (cs.Translate && cs.X.UserInputTypeDouble == 0 && cs.Y.UserInputTypeDouble == 0 &&
                cs.Z.UserInputTypeDouble == 0)
            {
                IsValid = false;
                ErrorMessage = "Please set translation value.";
                return false;
            }

            // Rotation needs both an axis and a nonzero angle, while mirroring needs only its
            // plane.
            if (cs.Rotate)
            {
                if (!cs.RotatePlanesSet)
                {
                    IsValid = false;
                    ErrorMessage = "Please set rotation axis.";
                    return false;
                }

                if (cs.RotateAngle == 0)
                {
                    IsValid = false;
                    ErrorMessage = "Please set rotation angle.";
                    return false;
                }
            }

            if (cs.Mirror && !cs.MirrorPlaneSet)
            {
                IsValid = false;
                ErrorMessage = "Please set mirror axis.";
                return false;
            }
        }

        // With no conditions left, the loop does nothing and the option is valid, so an emptied
        // list can be saved unless the single-empty-rule case at the top applied.
        IsValid = true;
        ErrorMessage = "";
        return true;
    }

    private void SaveCommand_Execute()
    {
        Logger.LogDebug($"{nameof(EditTransformOpt)}.{nameof(SaveCommand_Execute)}");
        // convert rule string to token list back to rule string as needed
        foreach (var cs in EditOpt.Conditions)
        {
            var o = new OptRule(lspecFile, cs.Rule);
            cs.Rule = o.GetRuleString();
        }

        // The modal dialog returns to its caller through DialogResult; the modeless window hands
        // the save to the external event handler.
        if (IsModalDialog)
        {
            DialogResult = true;
            // This close passes Window_Closing untouched, because that handler acts only for
            // modeless windows.
            Close();
        }
        else
        {
            WaitingForRevit = true;
            EditOpt.m_Handler.cond = null;
            EditOpt.m_Handler.request = EditTransOptRequest.Save;
            EditOpt.m_ExEvent.Raise();
        }
    }

    public ICommand CloseCommand => new RelayCommand(_ => CloseCommand_Execute(), _ => CloseCommand_CanExecute());

    private bool CloseCommand_CanExecute()
    {
        return true;
    }

    private void CloseCommand_Execute()
    {
        Logger.LogDebug($"{nameof(EditTransformOpt)}.{nameof(CloseCommand_Execute)}");
        // Modal: cancel without saving. Modeless: the same path as the red X, including the save
        // prompt.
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
}
