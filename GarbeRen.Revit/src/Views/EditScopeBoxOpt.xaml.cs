/*
 * Edits a scope box option and its list of conditions, either as a modal dialog or as a modeless
 * window that talks to Revit through an external event. In modeless mode, each request to Revit
 * fills the handler fields on ScopeBoxOpt (sbo, sboc, v, request) and then raises m_ExEvent. It
 * also sets WaitingForRevit, which blocks Save and cancels any close until the flag is cleared. A
 * close from the X button is cancelled and turned into a Close or SaveAndClose request;
 * Window_Closed then disposes the event and clears the application's reference. In modal mode,
 * RefreshLabels returns at once and Save and Close only set DialogResult.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Views;

/// <summary> Interaction logic for EditScopeBoxOpt.xaml </summary>


public partial class EditScopeBoxOpt : System.Windows.Window
{


    /// <summary>
    /// Chooses between DialogResult-based handling and routing actions through the external event
    /// handler.
    /// </summary>
    public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditScopeBoxOpt));

    public bool IsModalDialog
    {
        get
        {
            return (bool) this.GetValue(IsModalDialogProperty);
        }

        set
        {
            SetValue(IsModalDialogProperty, value);
        }
    }

    /// <summary>
    /// True while a request raised on m_ExEvent is pending; Save is disabled and closes are
    /// cancelled while it is set.
    /// </summary>
    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditScopeBoxOpt));

    public bool WaitingForRevit
    {
        get
        {
            return (bool) this.GetValue(WaitingForRevitProperty);
        }

        set
        {
            SetValue(WaitingForRevitProperty, value);
        }
    }

    public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditScopeBoxOpt));

    public string ErrorMessage
    {
        get
        {
            return (string) this.GetValue(ErrorMessageProperty);
        }
        set
        {
            SetValue(ErrorMessageProperty, value);
        }
    }

    public static readonly DependencyProperty ScopeBoxOptProperty = DependencyProperty.Register("ScopeBoxOpt", typeof(ScopeBoxOpt), typeof(EditScopeBoxOpt));

    public ScopeBoxOpt ScopeBoxOpt
    {
        get
        {
            return (ScopeBoxOpt) this.GetValue(ScopeBoxOptProperty);
        }
        set
        {
            SetValue(ScopeBoxOptProperty, value);
        }
    }

    public static readonly DependencyProperty SelCondProperty = DependencyProperty.Register("SelCond", typeof(ScopeBoxOptCond), typeof(EditScopeBoxOpt));

    public ScopeBoxOptCond SelCond
    {
        get
        {
            return (ScopeBoxOptCond) this.GetValue(SelCondProperty);
        }
        set
        {
            SetValue(SelCondProperty, value);
        }
    }

    /// <summary>
    /// View handed to the handler for close requests and used when each condition is validated.
    /// </summary>
    public Autodesk.Revit.DB.View ActiveView;

    /// <summary>
    /// Starts true, so any close not started by CloseViaHandler is treated as the X button;
    /// CloseViaHandler clears it so the next close goes through.
    /// </summary>
    public bool RedXClose = true;

    public bool IsDirty = false;

    public bool IsValid = false;

    public string lspecFile;




    /// <summary>
    /// Baseline for the dirty check; after a modeless save it is replaced with a copy of the saved
    /// conditions.
    /// </summary>
    public ScopeBoxOpt OriginalScopeBoxOpt;









    /// <summary>
    /// The handler receives the whole option and no single condition (sboc is null).
    /// </summary>
    private void RefreshLabels()
    {
        Logger.LogDebug($"{nameof(EditScopeBoxOpt)}.{nameof(RefreshLabels)}");

        if (IsModalDialog)
            return;

        WaitingForRevit = true;

        ScopeBoxOpt.m_Handler.sbo = ScopeBoxOpt;

        ScopeBoxOpt.m_Handler.sboc = null;
        ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.RefreshLabels;
        ScopeBoxOpt.m_ExEvent.Raise();




    }



    /// <summary>
    /// Selects the first condition when there is one, so the editor does not open empty.
    /// </summary>
    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        if ( this.ScopeBoxOpt.Conditions.Count > 0 )
        {
            // select first
            this.SelCond = this.ScopeBoxOpt.Conditions[0];
        }
        this.RefreshLabels();
    }

    private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
    {
        if ( this.IsModalDialog )
        {
            // transactions will be committed once user clicks OK or Cancel
        }
        else
        {
            // not neccessary to cancel close event if closed from CloseCommand
            if (this.WaitingForRevit)
            {
                // Closing while Revit is busy would leave the pending request with no window to
                // return to.
                e.Cancel = true;
            }
            else
            {
                // came from X
                if (this.RedXClose) 
                {
                    // The close is cancelled here; the window closes later, with RedXClose already
                    // false.
                    this.CloseViaHandler();
                    e.Cancel = true;
                }
                else
                {
                    // closed from CloseCommand
                }
            }
        }
       

    }

    private void CloseViaHandler()
    {
        Logger.LogDebug($"{nameof(EditScopeBoxOpt)}.{nameof(CloseViaHandler)}");

        // Cleared first so that the close which follows the handler's request is not routed back
        // here.
        this.RedXClose = false;

        // dirty, valid, then ask to save
        if (this.IsDirty && this.IsValid && MessageBox.Show("Save changes to Scope Box Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
        {
            this.WaitingForRevit = true;
            this.ScopeBoxOpt.m_Handler.sbo = this.ScopeBoxOpt;
            ScopeBoxOpt.m_Handler.sboc = null;
            ScopeBoxOpt.m_Handler.v = ActiveView;
            ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.SaveAndClose;
            ScopeBoxOpt.m_ExEvent.Raise();
        }
        else
        {
            this.WaitingForRevit = true;
            this.ScopeBoxOpt.m_Handler.sbo = this.ScopeBoxOpt;
            ScopeBoxOpt.m_Handler.sboc = null;
            ScopeBoxOpt.m_Handler.v = ActiveView;
            ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.Close;
            ScopeBoxOpt.m_ExEvent.Raise();
        }
    }

    private void Window_Closed(object sender, EventArgs e)
    {
        // In modeless mode, the external event is disposed and all references to it are dropped,
        // so no request can be raised for a window that no longer exists.
        this.DataContext = null;

        if (!IsModalDialog)
        {
            ScopeBoxOpt.m_ExEvent.Dispose();
            ScopeBoxOpt.m_ExEvent = null;
            ScopeBoxOpt.m_Handler = null;
            ExtApp.thisApp.EditScopeBoxOpt = null;
        }
    }



    #region "control events"

    private void btnPickAnotherScopeBox_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(EditScopeBoxOpt)}.{nameof(btnPickAnotherScopeBox_Click)}");

        this.WaitingForRevit = true;
        this.ScopeBoxOpt.m_Handler.sbo = this.ScopeBoxOpt;
        ScopeBoxOpt.m_Handler.sboc = null;
        ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.PickAnotherScopeBox;
        ScopeBoxOpt.m_ExEvent.Raise();
    }
    #endregion

    #region "commands"

    public System.Windows.Input.ICommand AddCondCommand
    {
        get
        {
            return new RelayCommand(a0 => this.AddCondCommand_Execute(), a0 => this.AddCondCommand_CanExecute(a0));
        }
    }

    /// <summary>
    /// Another condition can be added only when the first condition has both its from and to planes
    /// set; an empty list always allows it. Later conditions are not checked.
    /// </summary>
    private bool AddCondCommand_CanExecute(object obj)
    {
        if ( this.ScopeBoxOpt.Conditions.Count > 0 )
        {
            if (!this.ScopeBoxOpt.Conditions[0].FromPlanesSet || !this.ScopeBoxOpt.Conditions[0].ToPlanesSet)
            {
                return false;
            }
        }
        return true;
    }

    private void AddCondCommand_Execute()
    {
        Logger.LogDebug($"{nameof(EditScopeBoxOpt)}.{nameof(AddCondCommand_Execute)}");

        // The new condition is created with an empty rule, appended to the list and selected for
        // editing.
        var sboc = new ScopeBoxOptCond(this.ScopeBoxOpt, String.Empty);
        this.ScopeBoxOpt.Conditions.Add(sboc);
        this.SelCond = sboc;
    }


    public System.Windows.Input.ICommand DelCondCommand
    {
        get
        {
            // The command parameter is cast to ScopeBoxOptCond, so it must be bound to the
            // condition to delete.
            return new RelayCommand(a0 => this.DelCondCommand_Execute((ScopeBoxOptCond) a0), a0 => this.DelCondCommand_CanExecute(a0));
        }
    }

    private bool DelCondCommand_CanExecute(object obj)
    {
        if (this.ScopeBoxOpt.Conditions.Count > 0)
        {
            return true;
        }
        else
        {
            return false;
        }
    }

    private void DelCondCommand_Execute(ScopeBoxOptCond sboc)
    {
        Logger.LogDebug($"{nameof(EditScopeBoxOpt)}.{nameof(DelCondCommand_Execute)}");

        this.ScopeBoxOpt.Conditions.Remove(sboc);
        // Labels are refreshed because removing a condition changes what the scope box shows.
        this.RefreshLabels();
    }


    public System.Windows.Input.ICommand SaveCommand
    {
        get
        {
            return new RelayCommand(a0 => this.SaveCommand_Execute(), a0 => this.SaveCommand_CanExecute());
        }
    }

    /// <summary>
    /// Runs on every WPF requery and has side effects: it can update conditions, request a label
    /// refresh, and reset IsDirty, IsValid and ErrorMessage.
    /// </summary>
    private bool SaveCommand_CanExecute()
    {
        if (this.WaitingForRevit)
            return false;

        var hasChanges = false;

        foreach (ScopeBoxOptCond c in ScopeBoxOpt.Conditions)
        {
            var hasValidationResult = EditScopeBoxOptViewModel.ValidateAndUpdateScopeBoxCondition(c, this.ActiveView);
            // Once any condition reports a change, hasChanges stays true; labels are refreshed
            // once after the loop, not once per condition.
            if (!hasChanges && hasValidationResult) hasChanges = hasValidationResult;
        }

        if (hasChanges) this.RefreshLabels();

        // The returned tuple is (dirty, valid, error message).
        var b = EditScopeBoxOptViewModel.EvaluateScopeBoxChanges(this.ScopeBoxOpt, this.OriginalScopeBoxOpt, this.lspecFile);
        this.IsDirty = b.Item1;
        this.IsValid = b.Item2;
        this.ErrorMessage = b.Item3;

        return this.IsDirty && this.IsValid;
    }

    private void SaveCommand_Execute()
    {
        Logger.LogDebug($"{nameof(EditScopeBoxOpt)}.{nameof(SaveCommand_Execute)}");

        // Each condition's rule is rewritten into the form GetRuleString returns before it is
        // saved.
        foreach (ScopeBoxOptCond c in ScopeBoxOpt.Conditions)
        {
            var tmpRule = new OptRule(this.lspecFile, c.Rule);
            c.Rule = tmpRule.GetRuleString();
        }

        if (this.IsModalDialog)
        {
            this.DialogResult = true;
            this.Close();
        }
        else
        {
            this.WaitingForRevit = true;
            this.ScopeBoxOpt.m_Handler.sbo = this.ScopeBoxOpt;
            ScopeBoxOpt.m_Handler.sboc = null;
            ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.Save;
            ScopeBoxOpt.m_ExEvent.Raise();

            // so that SaveCommand_CanExecute() can use the original variable to compare against Me.ScopeBoxOpt
            Revit.Models.ScopeBoxOpt tmp = new Revit.Models.ScopeBoxOpt();
            tmp.Conditions = new ObservableCollection<ScopeBoxOptCond>();
            foreach (ScopeBoxOptCond c in this.ScopeBoxOpt.Conditions)
            {
                ScopeBoxOptCond newc = new ScopeBoxOptCond(tmp, String.Empty);
                newc.Rule = c.Rule;
                newc.FromPlane1 = c.FromPlane1;
                newc.FromPlane2 = c.FromPlane2;
                newc.ToPlane1 = c.ToPlane1;
                newc.ToPlane2 = c.ToPlane2;
                tmp.Conditions.Add(newc);
            }
            this.OriginalScopeBoxOpt = tmp;
        }
    }


    public System.Windows.Input.ICommand CloseCommand
    {
        get
        {
            return new RelayCommand(a0 => this.CloseCommand_Execute(), a0 => this.CloseCommand_CanExecute());
        }
    }

    private bool CloseCommand_CanExecute()
    {
        return true;
    }

    private void CloseCommand_Execute()
    {
        Logger.LogDebug($"{nameof(EditScopeBoxOpt)}.{nameof(CloseCommand_Execute)}");

        // A modal close reports false to the caller; a modeless close asks Revit through the
        // handler, which may prompt to save first.
        if (this.IsModalDialog)
        {
            this.DialogResult = false;
            this.Close();
        }
        else
        {
            this.CloseViaHandler();
        }


    }
    #endregion

    public EditScopeBoxOpt(Autodesk.Revit.DB.View v)
    {
        this.IsDirty = false;
        this.IsValid = false;

        this.InitializeComponent();

        this.ActiveView = v;
        // Both options start empty.
        this.ScopeBoxOpt = new ScopeBoxOpt();
        this.OriginalScopeBoxOpt = new ScopeBoxOpt();

        this.DataContext = this;
    }
}
