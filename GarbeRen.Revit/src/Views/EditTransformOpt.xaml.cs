/*
 * Edits the conditions of a TransformOpt (a rule plus translate, rotate, mirror and copy settings)
 * with the window itself as the binding source. In modal use, save and close end the dialog
 * through DialogResult. In modeless use, each action puts a request on EditOpt.m_Handler and
 * raises EditOpt.m_ExEvent so the work runs in Revit's context. WaitingForRevit marks an
 * outstanding request. SaveCommand_CanExecute compares EditOpt with OriginalOpt to set IsDirty,
 * then validates each condition to set IsValid and ErrorMessage. SaveAndClose reads those flags to
 * decide whether to offer saving.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views;

[global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
public partial class EditTransformOpt : Window
{
    /// <summary>
    /// Registered without metadata, so the bool and int properties start at false and 0 and the
    /// string and object properties start at null.
    /// </summary>
    public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditTransformOpt));

    /// <summary>
    /// Selects the path for save and close: a modal dialog result, or external-event requests to
    /// Revit.
    /// </summary>
    public bool IsModalDialog
    {
        get => Conversions.ToBoolean(GetValue(IsModalDialogProperty));
        set => SetValue(IsModalDialogProperty, value);
    }

    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditTransformOpt));

    /// <summary>
    /// While true, Window_Closing cancels any attempt to close the modeless window.
    /// </summary>
    public bool WaitingForRevit
    {
        get => Conversions.ToBoolean(GetValue(WaitingForRevitProperty));
        set => SetValue(WaitingForRevitProperty, value);
    }

    public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditTransformOpt));

    public string ErrorMessage
    {
        get => Conversions.ToString(GetValue(ErrorMessageProperty));
        set => SetValue(ErrorMessageProperty, value);
    }

    public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register("SelElemCount", typeof(int), typeof(EditTransformOpt));

    public int SelElemCount
    {
        get => Conversions.ToInteger(GetValue(SelElemCountProperty));
        set => SetValue(SelElemCountProperty, value);
    }

    public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(TransformOpt), typeof(EditTransformOpt));

    public TransformOpt EditOpt
    {
        get => (TransformOpt)GetValue(EditOptProperty);
        set => SetValue(EditOptProperty, value);
    }

    /// <summary>
    /// Set to the first condition by the constructor and to each newly added condition.
    /// </summary>
    public static readonly DependencyProperty SelCondProperty = DependencyProperty.Register("SelCond", typeof(TransformOptCond), typeof(EditTransformOpt));

    public TransformOptCond SelCond
    {
        get => (TransformOptCond)GetValue(SelCondProperty);
        set => SetValue(SelCondProperty, value);
    }

    public View ActiveView;
    public string lspecFile;
    /// <summary>
    /// True from construction, so a close from the title bar is diverted into SaveAndClose;
    /// SaveAndClose clears it so a later Close is not diverted again.
    /// </summary>
    public bool RedXClose;
    /// <summary>
    /// IsDirty and IsValid are written by SaveCommand_CanExecute and read by SaveAndClose, so they
    /// hold the result of the last CanExecute query.
    /// </summary>
    public bool IsDirty;
    public bool IsValid;

    /// <summary>
    /// Baseline that SaveCommand_CanExecute compares EditOpt against to decide whether anything
    /// changed.
    /// </summary>
    public TransformOpt OriginalOpt;

    public Document doc;

    /// <summary>
    /// Like the other requests, this clears the handler's cond field before it sets the request and
    /// raises the event.
    /// </summary>
    private void RefreshLabels()
    {
        Logger.LogDebug(@"EditTransformOpt.RefreshLabels");

        WaitingForRevit = true;

        EditOpt.m_Handler.cond = null;
        EditOpt.m_Handler.request = EditTransOptRequest.RefreshLabels;
        EditOpt.m_ExEvent.Raise();
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        // Label refresh needs the external event, so it runs only for a modeless window.
        if (!IsModalDialog)
            RefreshLabels();
    }

    private void Window_Closing(object sender, CancelEventArgs e)
    {
        // A modal window closes freely; its result comes from DialogResult set by the save and
        // close commands.
        if (IsModalDialog) return;
        if (WaitingForRevit)
        {
            e.Cancel = true;
        }
        else if (RedXClose)
        {
            // Cancels this close and routes it to SaveAndClose, which first clears RedXClose so
            // that a later Close is not diverted here again.
            e.Cancel = true;
            SaveAndClose();
        }
    }

    private void Window_Closed(object sender, EventArgs e)
    {
        // Clears the bindings, then for a modeless window disposes the external event before
        // dropping it, the handler and the app's reference to this window.
        DataContext = null;
        if (!IsModalDialog)
        {
            EditOpt.m_ExEvent.Dispose();
            EditOpt.m_ExEvent = null;
            EditOpt.m_Handler = null;
            ExtApp.thisApp.EditTransformOpt = null;
        }
    }

    /// <summary>
    /// Uses IsDirty and IsValid as last computed by SaveCommand_CanExecute. Only a dirty and valid
    /// option prompts; the Yes answer raises SaveAndClose, while No and every other case raise a
    /// plain Close request.
    /// </summary>
    private void SaveAndClose()
    {
        Logger.LogDebug(@"EditTransformOpt.SaveAndClose");

        RedXClose = false;

        if (IsDirty && IsValid)
        {
            if (MessageBox.Show(@"Save changes to Transform Option?", @"Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                // Each rule is parsed against lspecFile and replaced by OptRule's own string form,
                // so the stored text matches what OptRule produces.
                foreach (TransformOptCond c in EditOpt.Conditions)
                    c.Rule = new OptRule(lspecFile, c.Rule).GetRuleString();

                WaitingForRevit = true;

                EditOpt.m_Handler.cond = null;
                EditOpt.m_Handler.request = EditTransOptRequest.SaveAndClose;
                EditOpt.m_ExEvent.Raise();
            }
            else
            {
                EditOpt.m_Handler.cond = null;
                EditOpt.m_Handler.request = EditTransOptRequest.Close;
                EditOpt.m_ExEvent.Raise();
            }
        }
        else
        {
            EditOpt.m_Handler.cond = null;
            EditOpt.m_Handler.request = EditTransOptRequest.Close;
            EditOpt.m_ExEvent.Raise();
        }
    }

    /// <summary>
    /// Each read of a command property builds a new RelayCommand around the methods below.
    /// </summary>
    public System.Windows.Input.ICommand AddCondCommand => new RelayCommand(_ => AddCondCommand_Execute(), AddCondCommand_CanExecute);

    private bool AddCondCommand_CanExecute(object obj) => true;

    private void AddCondCommand_Execute()
    {
        Logger.LogDebug(@"EditTransformOpt.AddCondCommand_Execute");

        // A new condition starts with an empty rule, so saving stays disabled with "'Rule' cannot
        // be empty." until a rule is entered.
        var cond = new TransformOptCond(EditOpt, doc, "");
        EditOpt.Conditions.Add(cond);
        SelCond = cond;
    }

    public System.Windows.Input.ICommand DelCondCommand => new RelayCommand(c => DelCondCommand_Execute((TransformOptCond)c), DelCondCommand_CanExecute);

    /// <summary>
    /// The parameter passed to Execute is the condition to remove, taken from the binding's
    /// CommandParameter.
    /// </summary>
    private bool DelCondCommand_CanExecute(object obj) => EditOpt.Conditions.Count > 0 ? true : false;

    private void DelCondCommand_Execute(TransformOptCond cond)
    {
        Logger.LogDebug(@"EditTransformOpt.DelCondCommand_Execute");

        EditOpt.Conditions.Remove(cond);
    }

    public System.Windows.Input.ICommand SaveCommand => new RelayCommand(_ => SaveCommand_Execute(), _ => SaveCommand_CanExecute());

    /// <summary>
    /// Runs for its side effects as well as its result: it sets IsDirty, IsValid and ErrorMessage,
    /// and clears plane references that Revit reports as deleted. Steps run in order: the
    /// empty-option check, plane pruning, the change comparison, then validation.
    /// </summary>
    private bool SaveCommand_CanExecute()
    {
        // If no rules exist AND the original opt was also empty, there's nothing to save
        if (EditOpt.Conditions.Count < 1 && OriginalOpt.Conditions.Count == 1 && string.IsNullOrEmpty(OriginalOpt.Conditions[0].Rule))
        {
            // With zero edited conditions and an original holding one blank-rule condition, the
            // option counts as unchanged and valid, with no message. The index is only read once
            // the count is known to be 1.
            IsDirty = false;
            IsValid = true;
            ErrorMessage = "";
            return false;
        }

        // Ensure Plane selections are still valid
        foreach (TransformOptCond cond in EditOpt.Conditions)
        {
            // A deleted Revit element reports IsValidObject false. Both rotate planes are cleared
            // together because they define one axis, and the cleared flag makes validation report
            // a missing rotation axis.
            if (cond.RotatePlane1 is not null && !cond.RotatePlane1.IsValidObject)
            {
                cond.RotatePlane1 = null;
                cond.RotatePlane2 = null;
                cond.RotatePlanesSet = false;
            }
            if (cond.RotatePlane2 is not null && !cond.RotatePlane2.IsValidObject)
            {
                cond.RotatePlane1 = null;
                cond.RotatePlane2 = null;
                cond.RotatePlanesSet = false;
            }
            if (cond.MirrorPlane is not null && !cond.MirrorPlane.IsValidObject)
            {
                cond.MirrorPlane = null;
                cond.MirrorPlaneSet = false;
            }
        }

        // Conditions are compared pairwise by index only when both lists have the same count; any
        // difference in count is a change.
        bool changed = false;
        if (EditOpt.Conditions.Count == OriginalOpt.Conditions.Count)
        {
            int loopTo = EditOpt.Conditions.Count - 1;
            for (int i = 0; i <= loopTo; i++)
            {
                // Rules are compared case-insensitively and without surrounding whitespace, so "
                // Wall " equals "wall". Numbers are compared with exact equality. A Copy mismatch
                // counts as a change on its own.
                if (!(
                    string.CompareOrdinal(EditOpt.Conditions[i].Rule.ToLower().Trim(), OriginalOpt.Conditions[i].Rule.ToLower().Trim()) == 0
                    && EditOpt.Conditions[i].Translate == OriginalOpt.Conditions[i].Translate
                    && EditOpt.Conditions[i].X.UserInputTypeDouble == OriginalOpt.Conditions[i].X.UserInputTypeDouble
                    && EditOpt.Conditions[i].Y.UserInputTypeDouble == OriginalOpt.Conditions[i].Y.UserInputTypeDouble
                    && EditOpt.Conditions[i].Z.UserInputTypeDouble == OriginalOpt.Conditions[i].Z.UserInputTypeDouble
                    && EditOpt.Conditions[i].Rotate == OriginalOpt.Conditions[i].Rotate
                    && EditOpt.Conditions[i].RotateAngle == OriginalOpt.Conditions[i].RotateAngle
                    && EditOpt.Conditions[i].Mirror == OriginalOpt.Conditions[i].Mirror)
                || !(EditOpt.Conditions[i].Copy == OriginalOpt.Conditions[i].Copy))
                {
                    changed = true;
                    break;
                }

                // For each plane slot, a change is either side set while the other is null, or
                // both set with either one deleted or with different element Ids. Both null counts
                // as equal.
                if (EditOpt.Conditions[i].RotatePlane1 is not null && OriginalOpt.Conditions[i].RotatePlane1 is not null)
                {
                    if (EditOpt.Conditions[i].RotatePlane1.IsValidObject is false || OriginalOpt.Conditions[i].RotatePlane1.IsValidObject is false)
                    {
                        changed = true;
                        break;
                    }
                    if (EditOpt.Conditions[i].RotatePlane1.Id.Equals(OriginalOpt.Conditions[i].RotatePlane1.Id) is false)
                    {
                        changed = true;
                        break;
                    }
                }
                else if (EditOpt.Conditions[i].RotatePlane1 is null && OriginalOpt.Conditions[i].RotatePlane1 is not null)
                {
                    changed = true;
                    break;
                }
                else if (EditOpt.Conditions[i].RotatePlane1 is not null && OriginalOpt.Conditions[i].RotatePlane1 is null)
                {
                    changed = true;
                    break;
                }

                // Same three-way check for the second rotation plane.
                if (EditOpt.Conditions[i].RotatePlane2 is not null && OriginalOpt.Conditions[i].RotatePlane2 is not null)
                {
                    if (EditOpt.Conditions[i].RotatePlane2.IsValidObject is false || OriginalOpt.Conditions[i].RotatePlane2.IsValidObject is false)
                    {
                        changed = true;
                        break;
                    }
                    if (EditOpt.Conditions[i].RotatePlane2.Id.Equals(OriginalOpt.Conditions[i].RotatePlane2.Id) is false)
                    {
                        changed = true;
                        break;
                    }
                }
                else if (EditOpt.Conditions[i].RotatePlane2 is null && OriginalOpt.Conditions[i].RotatePlane2 is not null)
                {
                    changed = true;
                    break;
                }
                else if (EditOpt.Conditions[i].RotatePlane2 is not null && OriginalOpt.Conditions[i].RotatePlane2 is null)
                {
                    changed = true;
                    break;
                }

                // Same three-way check for the mirror plane.
                if (EditOpt.Conditions[i].MirrorPlane is not null && OriginalOpt.Conditions[i].MirrorPlane is not null)
                {
                    if (EditOpt.Conditions[i].MirrorPlane.IsValidObject is false || OriginalOpt.Conditions[i].MirrorPlane.IsValidObject is false)
                    {
                        changed = true;
                        break;
                    }
                    if (EditOpt.Conditions[i].MirrorPlane.Id.Equals(OriginalOpt.Conditions[i].MirrorPlane.Id) is false)
                    {
                        changed = true;
                        break;
                    }
                }
                else if (EditOpt.Conditions[i].MirrorPlane is null && OriginalOpt.Conditions[i].MirrorPlane is not null)
                {
                    changed = true;
                    break;
                }
                else if (EditOpt.Conditions[i].MirrorPlane is not null && OriginalOpt.Conditions[i].MirrorPlane is null)
                {
                    changed = true;
                    break;
                }
            }

            // Unchanged means nothing to save: the command is disabled with no error, and
            // SaveAndClose will not prompt.
            if (!changed)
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

        // Validation stops at the first failing condition, and rule errors come before action
        // errors, so ErrorMessage shows only the first problem found.
        foreach (var cond in EditOpt.Conditions)
        {
            if (string.IsNullOrEmpty(cond.Rule))
            {
                IsValid = false;
                ErrorMessage = "'Rule' cannot be empty.";
                return false;
            }

            var optRule = new OptRule(lspecFile, cond.Rule);
            // ValidRule returns null for a valid rule; otherwise its DisplayText names the part
            // where parsing failed.
            var invalidPart = optRule.ValidRule(lspecFile);
            if (invalidPart is not null)
            {
                IsValid = false;
                ErrorMessage = "Rule error near ' " + invalidPart.DisplayText + " '";
                return false;
            }

            // At least one of translate, rotate or mirror must be chosen.
            if (!(cond.Translate || cond.Rotate || cond.Mirror))
            {
                IsValid = false;
                ErrorMessage = "Please set a transform action.";
                return false;
            }
            // An all-zero translation is rejected; for example, X=0, Y=0, Z=1 passes.
            if (cond.Translate && cond.X.UserInputTypeDouble == 0d && cond.Y.UserInputTypeDouble == 0d && cond.Z.UserInputTypeDouble == 0d)
            {
                IsValid = false;
                ErrorMessage = "Please set translation value.";
                return false;
            }
            // Rotation needs both the axis planes and a non-zero angle.
            if (cond.Rotate)
            {
                if (!cond.RotatePlanesSet)
                {
                    IsValid = false;
                    ErrorMessage = "Please set rotation axis.";
                    return false;
                }
                if (cond.RotateAngle == 0d)
                {
                    IsValid = false;
                    ErrorMessage = "Please set rotation angle.";
                    return false;
                }
            }
            if (cond.Mirror)
            {
                if (!cond.MirrorPlaneSet)
                {
                    IsValid = false;
                    ErrorMessage = "Please set mirror axis.";
                    return false;
                }
            }
        }

        IsValid = true;
        ErrorMessage = "";
        return true;
    }

    private void SaveCommand_Execute()
    {
        Logger.LogDebug(@"EditTransformOpt.SaveCommand_Execute");

        // Rules are normalised the same way as in SaveAndClose before either path hands the option
        // on.
        foreach (TransformOptCond c in EditOpt.Conditions)
            c.Rule = new OptRule(lspecFile, c.Rule).GetRuleString();

        if (IsModalDialog)
        {
            // Window_Closing returns early for a modal window, so this Close goes through.
            DialogResult = true;
            Close();
        }
        else
        {
            // The modeless window stays open; only a Save request is raised.
            WaitingForRevit = true;

            EditOpt.m_Handler.cond = null;
            EditOpt.m_Handler.request = EditTransOptRequest.Save;
            EditOpt.m_ExEvent.Raise();
        }
    }

    public System.Windows.Input.ICommand CloseCommand => new RelayCommand(_ => CloseCommand_Execute(), _ => CloseCommand_CanExecute());

    private bool CloseCommand_CanExecute() => true;

    private void CloseCommand_Execute()
    {
        Logger.LogDebug(@"EditTransformOpt.CloseCommand_Execute");

        if (IsModalDialog)
        {
            // Modal cancel returns false. Modeless close goes through SaveAndClose so unsaved
            // valid changes can be offered for saving.
            DialogResult = false;
            Close();
        }
        else
        {
            SaveAndClose();
        }
    }

    public EditTransformOpt(View v, Document document)
    {
        // IsValid starts false until SaveCommand_CanExecute first runs.
        RedXClose = true;
        IsDirty = false;
        IsValid = false;
        InitializeComponent();

        ActiveView = v;
        doc = document;

        // EditOpt and OriginalOpt are two separate objects built from the same document, so edits
        // never touch the baseline. Reading Conditions[0] below requires the new option to hold at
        // least one condition.
        EditOpt = new TransformOpt(doc);
        OriginalOpt = new TransformOpt(doc);

        // setting first condition as default as this is a property in the UI
        SelCond = EditOpt.Conditions[0];

        // Bindings resolve against this window's own dependency properties and command properties.
        DataContext = this;
    }

    private void btnPickAnotherTransformOption_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug(@"EditTransformOpt.btnPickAnotherTransformOption_Click");

        // Marks a request as outstanding so the modeless window cannot be closed while Revit
        // handles the pick.
        WaitingForRevit = true;

        EditOpt.m_Handler.request = EditTransOptRequest.PickAnotherTransformOpt;
        EditOpt.m_ExEvent.Raise();
    }
}
