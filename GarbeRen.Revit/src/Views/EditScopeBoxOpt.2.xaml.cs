#pragma warning disable CS0108, CS0114, CS8981
#pragma warning disable BC40000, BC400005, BC400039, BC50014, BC30203
#pragma warning disable 436
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit.Views;

[DesignerGenerated]
public class EditScopeBoxOpt : Window, System.Windows.Markup.IComponentConnector
{
    public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditScopeBoxOpt));

    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditScopeBoxOpt));

    public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditScopeBoxOpt));

    public static readonly DependencyProperty ScopeBoxOptProperty = DependencyProperty.Register("ScopeBoxOpt", typeof(ScopeBoxOpt), typeof(EditScopeBoxOpt));

    public static readonly DependencyProperty SelCondProperty = DependencyProperty.Register("SelCond", typeof(ScopeBoxOptCond), typeof(EditScopeBoxOpt));

    public View ActiveView;

    public string lspecFile;

    public bool RedXClose;

    public bool IsDirty;

    public bool IsValid;

    public ScopeBoxOpt OriginalScopeBoxOpt;

    private bool _contentLoaded;

    public bool IsModalDialog
    {
        get
        {
            return Conversions.ToBoolean(GetValue(IsModalDialogProperty));
        }
        set
        {
            SetValue(IsModalDialogProperty, value);
        }
    }

    public bool WaitingForRevit
    {
        get
        {
            return Conversions.ToBoolean(GetValue(WaitingForRevitProperty));
        }
        set
        {
            SetValue(WaitingForRevitProperty, value);
        }
    }

    public string ErrorMessage
    {
        get
        {
            return Conversions.ToString(GetValue(ErrorMessageProperty));
        }
        set
        {
            SetValue(ErrorMessageProperty, value);
        }
    }

    public ScopeBoxOpt ScopeBoxOpt
    {
        get
        {
            return (ScopeBoxOpt)GetValue(ScopeBoxOptProperty);
        }
        set
        {
            SetValue(ScopeBoxOptProperty, value);
        }
    }

    public ScopeBoxOptCond SelCond
    {
        get
        {
            return (ScopeBoxOptCond)GetValue(SelCondProperty);
        }
        set
        {
            SetValue(SelCondProperty, value);
        }
    }

    internal virtual Button btnDelCond { get; [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)] set; }

    internal virtual Button btnAddCond { get; [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)] set; }

    internal virtual TabControl tcConditions { get; [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)] set; }

    internal virtual Button btnSave { get; [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)] set; }

    internal virtual Button btnClose { get; [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)] set; }

    internal virtual Button btnOk { get; [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)] set; }

    internal virtual Button btnCancel { get; [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)] set; }

    private void RefreshLabels()
    {
        Logger.LogDebug($"{"EditScopeBoxOpt"}.{"RefreshLabels"}");
        if (IsModalDialog)
        {
            return;
        }

        WaitingForRevit = true;
        ScopeBoxOpt.m_Handler.sbo = ScopeBoxOpt;
        ScopeBoxOpt.m_Handler.sboc = null;
        ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.RefreshLabels;
        ScopeBoxOpt.m_ExEvent.Raise();
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        if (ScopeBoxOpt.Conditions.Count > 0)
        {
            SelCond = ScopeBoxOpt.Conditions[0];
        }

        RefreshLabels();
    }

    private void Window_Closing(object sender, CancelEventArgs e)
    {
        if (!IsModalDialog)
        {
            if (WaitingForRevit)
            {
                e.Cancel = true;
            }
            else
            if (RedXClose)
            {
                CloseViaHandler();
                e.Cancel = true;
            }
        }
    }

    private void CloseViaHandler()
    {
        Logger.LogDebug($"{"EditScopeBoxOpt"}.{"CloseViaHandler"}");
        RedXClose = false;
        if (IsDirty && IsValid && System.Windows.MessageBox.Show("Save changes to Scope Box Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
        {
            WaitingForRevit = true;
            ScopeBoxOpt.m_Handler.sbo = ScopeBoxOpt;
            ScopeBoxOpt.m_Handler.sboc = null;
            ScopeBoxOpt.m_Handler.v = ActiveView;
            ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.SaveAndClose;
            ScopeBoxOpt.m_ExEvent.Raise();
        }
        else
        {
            WaitingForRevit = true;
            ScopeBoxOpt.m_Handler.sbo = ScopeBoxOpt;
            ScopeBoxOpt.m_Handler.sboc = null;
            ScopeBoxOpt.m_Handler.v = ActiveView;
            ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.Close;
            ScopeBoxOpt.m_ExEvent.Raise();
        }
    }

    private void Window_Closed(object sender, EventArgs e)
    {
        base.DataContext = null;
        if (!IsModalDialog)
        {
            ScopeBoxOpt.m_ExEvent.Dispose();
            ScopeBoxOpt.m_ExEvent = null;
            ScopeBoxOpt.m_Handler = null;
            ExtApp.thisApp.EditScopeBoxOpt = null;
        }
    }

    private void btnPickAnotherScopeBox_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{"EditScopeBoxOpt"}.{"btnPickAnotherScopeBox_Click"}");
        WaitingForRevit = true;
        ScopeBoxOpt.m_Handler.sbo = ScopeBoxOpt;
        ScopeBoxOpt.m_Handler.sboc = null;
        ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.PickAnotherScopeBox;
        ScopeBoxOpt.m_ExEvent.Raise();
    }

    public ICommand AddCondCommand
    {
        get
        {
            return new RelayCommand((object obj) => AddCondCommand_Execute(), AddCondCommand_CanExecute);
        }
    }

    private bool AddCondCommand_CanExecute(object obj)
    {
        if (ScopeBoxOpt.Conditions.Count > 0 && (!ScopeBoxOpt.Conditions[0].FromPlanesSet || !ScopeBoxOpt.Conditions[0].ToPlanesSet))
        {
            return false;
        }

        return true;
    }

    private void AddCondCommand_Execute()
    {
        Logger.LogDebug($"{"EditScopeBoxOpt"}.{"AddCondCommand_Execute"}");
        ScopeBoxOptCond scopeBoxOptCond = new ScopeBoxOptCond(ScopeBoxOpt, "");
        ScopeBoxOpt.Conditions.Add(scopeBoxOptCond);
        SelCond = scopeBoxOptCond;
    }

    public ICommand DelCondCommand
    {
        get
        {
            return new RelayCommand((object obj) => DelCondCommand_Execute((ScopeBoxOptCond)obj), DelCondCommand_CanExecute);
        }
    }

    private bool DelCondCommand_CanExecute(object obj)
    {
        if (ScopeBoxOpt.Conditions.Count > 0)
        {
            return true;
        }

        return false;
    }

    private void DelCondCommand_Execute(ScopeBoxOptCond sboc)
    {
        Logger.LogDebug($"{"EditScopeBoxOpt"}.{"DelCondCommand_Execute"}");
        ScopeBoxOpt.Conditions.Remove(sboc);
        RefreshLabels();
    }

    public ICommand SaveCommand
    {
        get
        {
            return new RelayCommand((object obj) => SaveCommand_Execute(), (object obj) => SaveCommand_CanExecute());
        }
    }

    private bool SaveCommand_CanExecute()
    {
        if (WaitingForRevit)
        {
            return false;
        }

        bool flag = false;
        foreach (ScopeBoxOptCond cond in ScopeBoxOpt.Conditions)
        {
            bool rebuildLabels = EditScopeBoxOptViewModel.ValidateAndUpdateScopeBoxCondition(cond, ActiveView);
            if (!flag && rebuildLabels)
            {
                flag = rebuildLabels;
            }
        }

        if (flag)
        {
            RefreshLabels();
        }

        (bool, bool, string) tuple = EditScopeBoxOptViewModel.EvaluateScopeBoxChanges(ScopeBoxOpt, OriginalScopeBoxOpt, lspecFile);
        IsDirty = tuple.Item1;
        IsValid = tuple.Item2;
        ErrorMessage = tuple.Item3;
        if (IsDirty)
        {
            return IsValid;
        }

        return false;
    }

    private void SaveCommand_Execute()
    {
        Logger.LogDebug($"{"EditScopeBoxOpt"}.{"SaveCommand_Execute"}");
        foreach (ScopeBoxOptCond item in ScopeBoxOpt.Conditions)
        {
            OptRule optRule = new OptRule(lspecFile, item.Rule);
            item.Rule = optRule.GetRuleString();
        }

        if (IsModalDialog)
        {
            base.DialogResult = true;
            Close();
            return;
        }

        WaitingForRevit = true;
        ScopeBoxOpt.m_Handler.sbo = ScopeBoxOpt;
        ScopeBoxOpt.m_Handler.sboc = null;
        ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.Save;
        ScopeBoxOpt.m_ExEvent.Raise();
        ScopeBoxOpt scopeBoxOpt = new ScopeBoxOpt
        {
            Conditions = new ObservableCollection<ScopeBoxOptCond>()
        };
        foreach (ScopeBoxOptCond current in ScopeBoxOpt.Conditions)
        {
            scopeBoxOpt.Conditions.Add(new ScopeBoxOptCond(scopeBoxOpt, "")
            {
                Rule = current.Rule,
                FromPlane1 = current.FromPlane1,
                FromPlane2 = current.FromPlane2,
                ToPlane1 = current.ToPlane1,
                ToPlane2 = current.ToPlane2
            });
        }

        OriginalScopeBoxOpt = scopeBoxOpt;
    }

    public ICommand CloseCommand
    {
        get
        {
            return new RelayCommand((object obj) => CloseCommand_Execute(), (object obj) => CloseCommand_CanExecute());
        }
    }

    private bool CloseCommand_CanExecute()
    {
        return true;
    }

    private void CloseCommand_Execute()
    {
        Logger.LogDebug($"{"EditScopeBoxOpt"}.{"CloseCommand_Execute"}");
        if (IsModalDialog)
        {
            base.DialogResult = false;
            Close();
        }
        else
        {
            CloseViaHandler();
        }
    }

    public EditScopeBoxOpt(View v)
    {
        RedXClose = true;
        IsDirty = false;
        IsValid = false;
        InitializeComponent();
        ActiveView = v;
        ScopeBoxOpt = new ScopeBoxOpt();
        OriginalScopeBoxOpt = new ScopeBoxOpt();
        base.DataContext = this;
    }

    [System.Diagnostics.DebuggerNonUserCode]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    public void InitializeComponent()
    {
        if (_contentLoaded)
        {
            return;
        }

        _contentLoaded = true;
        System.Uri resourceLocator = new System.Uri("/GarbeRen.Revit;V27.1.0.0;component/views/editscopeboxopt.xaml", System.UriKind.Relative);
        System.Windows.Application.LoadComponent(this, resourceLocator);
    }

    [System.Diagnostics.DebuggerNonUserCode]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
    public void Connect(int connectionId, object target)
    {
        if (connectionId == 1)
        {
            ((EditScopeBoxOpt)target).Loaded += Window_Loaded;
            ((EditScopeBoxOpt)target).Closed += Window_Closed;
            ((EditScopeBoxOpt)target).Closing += Window_Closing;
        }
        else
        if (connectionId == 2)
        {
            btnDelCond = ((System.Windows.Controls.Button)target);
        }
        else
        if (connectionId == 3)
        {
            btnAddCond = ((System.Windows.Controls.Button)target);
        }
        else
        if (connectionId == 4)
        {
            ((System.Windows.Controls.Primitives.ButtonBase)target).Click += btnPickAnotherScopeBox_Click;
        }
        else
        if (connectionId == 5)
        {
            tcConditions = ((System.Windows.Controls.TabControl)target);
        }
        else
        if (connectionId == 6)
        {
            btnSave = ((System.Windows.Controls.Button)target);
        }
        else
        if (connectionId == 7)
        {
            btnClose = ((System.Windows.Controls.Button)target);
        }
        else
        if (connectionId == 8)
        {
            btnOk = ((System.Windows.Controls.Button)target);
        }
        else
        if (connectionId == 9)
        {
            btnCancel = ((System.Windows.Controls.Button)target);
        }
        else
        {
            _contentLoaded = true;
        }
    }
}
