#pragma warning disable CS0108, CS0114, CS8981
#pragma warning disable BC40000, BC400005, BC400039, BC50014, BC30203
#pragma warning disable 436
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit.Views;

[DesignerGenerated]
public class EditRevitLinks : Window, System.Windows.Markup.IComponentConnector
{
    public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditRevitLinks));

    public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(LinkedFile), typeof(EditRevitLinks));

    public static readonly DependencyProperty RevitLinks2Property = DependencyProperty.Register("RevitLinks2", typeof(ObservableCollection<LinkedFile>), typeof(EditRevitLinks));

    public static readonly DependencyProperty OriginalLinkedFileProperty = DependencyProperty.Register("OriginalLinkedFile", typeof(LinkedFile), typeof(EditRevitLinks));

    public static readonly DependencyProperty tmpLotJobSheetSetProperty = DependencyProperty.Register("tmpLotJobSheetSet", typeof(LinkedFile), typeof(EditRevitLinks));

    public string lspecFile;

    public bool IsDirty;

    public bool IsValid;

    public LinkedFile OriginalOpt;

    public ObservableCollection<LinkedFile> oldvssList;

    private bool _contentLoaded;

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

    public LinkedFile EditOpt
    {
        get
        {
            return (LinkedFile)GetValue(EditOptProperty);
        }
        set
        {
            SetValue(EditOptProperty, value);
        }
    }

    public ObservableCollection<LinkedFile> RevitLinks2
    {
        get
        {
            return (ObservableCollection<LinkedFile>)GetValue(RevitLinks2Property);
        }
        set
        {
            SetValue(RevitLinks2Property, value);
        }
    }

    public LinkedFile OriginalLinkedFile
    {
        get
        {
            return (LinkedFile)GetValue(OriginalLinkedFileProperty);
        }
        set
        {
            SetValue(OriginalLinkedFileProperty, value);
        }
    }

    public LinkedFile tmpLotJobSheetSet
    {
        get
        {
            return (LinkedFile)GetValue(tmpLotJobSheetSetProperty);
        }
        set
        {
            SetValue(tmpLotJobSheetSetProperty, value);
        }
    }

    internal virtual System.Windows.Controls.TextBox tbRule { get; [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)] set; }

    internal virtual Button btnOk { get; [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)] set; }

    internal virtual Button btnCancel { get; [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)] set; }

    private void RuleBuilder_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{"EditRevitLinks"}.{"RuleBuilder_Click"}");
        RuleBuilder ruleBuilder = new RuleBuilder(lspecFile)
        {
            Rule = new OptRule(lspecFile, EditOpt.Rules),
            OptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, blLoadZeroCostOpts: true)
        };
        if (ruleBuilder.ShowDialog() == true)
        {
            EditOpt.Rules = ruleBuilder.Rule.GetRuleString();
        }

        tbRule.Focus();
    }

    public EditRevitLinks(Document doc)
    {
        IsDirty = false;
        IsValid = false;
        InitializeComponent();
        EditOpt = new LinkedFile();
        OriginalOpt = new LinkedFile();
        RevitLinks2 = new ObservableCollection<LinkedFile>(SettingTools.GetRevitLinkedFiles(doc));
        base.DataContext = this;
    }

    public ICommand OkCommand
    {
        get
        {
            return new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
        }
    }

    private bool OkCommand_CanExecute(object obj)
    {
        if (!(Operators.CompareString(EditOpt.ExportPDFSettingsModel.Name.ToLower(), OriginalOpt.ExportPDFSettingsModel.Name.ToLower(), TextCompare: false) == 0 && Operators.CompareString(EditOpt.Rules.Trim().ToLower(), OriginalOpt.Rules.Trim().ToLower(), TextCompare: false) == 0) || !(EditOpt.IsChecked == OriginalOpt.IsChecked))
        {
            IsDirty = true;
        }
        else
        {
            IsDirty = false;
        }

        OptRule optRule = new OptRule(lspecFile, EditOpt.Rules.Trim());
        RulePart rulePart = optRule.ValidRule(lspecFile);
        if (rulePart != null)
        {
            IsValid = false;
            ErrorMessage = "Rule error near ' " + rulePart.DisplayText + " '";
            return false;
        }
        IsValid = true;
        ErrorMessage = "";
        if (IsDirty)
        {
            return true;
        }

        return false;
    }

    private void OkCommand_Execute(object obj)
    {
        Logger.LogDebug($"{"EditRevitLinks"}.{"OkCommand_Execute"}");
        OptRule optRule = new OptRule(lspecFile, EditOpt.Rules);
        EditOpt.Rules = optRule.GetRuleString();
        base.DialogResult = true;
        Close();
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

    private void CancelCommand_Execute(object obj)
    {
        Logger.LogDebug($"{"EditRevitLinks"}.{"CancelCommand_Execute"}");
        base.DialogResult = false;
        Close();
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
        System.Uri resourceLocator = new System.Uri("/GarbeRen.Revit;V27.1.0.0;component/views/editrevitlinks.xaml", System.UriKind.Relative);
        System.Windows.Application.LoadComponent(this, resourceLocator);
    }

    [System.Diagnostics.DebuggerNonUserCode]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
    public void Connect(int connectionId, object target)
    {
        if (connectionId == 1)
        {
            tbRule = ((System.Windows.Controls.TextBox)target);
        }
        else
        if (connectionId == 2)
        {
            ((System.Windows.Controls.Primitives.ButtonBase)target).Click += RuleBuilder_Click;
        }
        else
        if (connectionId == 3)
        {
            btnOk = ((System.Windows.Controls.Button)target);
        }
        else
        if (connectionId == 4)
        {
            btnCancel = ((System.Windows.Controls.Button)target);
        }
        else
        {
            _contentLoaded = true;
        }
    }
}
