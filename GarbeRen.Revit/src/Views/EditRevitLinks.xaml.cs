/*
 * Edits one linked-file option in a WPF dialog that binds to its own properties, because the
 * window is its own DataContext. EditOpt holds the values being edited, and OriginalOpt holds the
 * values they are compared against. The OK command's can-execute check recomputes IsDirty, IsValid
 * and ErrorMessage each time WPF evaluates it, by comparing EditOpt with OriginalOpt and
 * validating the rule text against lspecFile. Both the rule builder and OK pass rule text through
 * OptRule, so the stored rule takes the form GetRuleString returns. OK and Cancel set DialogResult
 * and close the window.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.DataIsolation;
using GarbeRen.Revit;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Forms;
using System.Buffers.Text;
using Autodesk.Revit.DB;
using Path = System.IO.Path;

namespace GarbeRen.Revit.Views;

public partial class EditRevitLinks : System.Windows.Window
{
    /// <summary>
    /// Bound to the error text shown in the dialog; OkCommand_CanExecute rewrites it on each
    /// evaluation, and sets it to an empty string when the rule is valid.
    /// </summary>
    public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditRevitLinks));

    public string ErrorMessage
    {
        get
        {
            return (string) this.GetValue(ErrorMessageProperty);
        }
        set
        {
            this.SetValue(ErrorMessageProperty, value);
        }
    }

    /// <summary>
    /// The option being edited; OkCommand_CanExecute compares it with OriginalOpt on every
    /// evaluation.
    /// </summary>
    public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(LinkedFile), typeof(EditRevitLinks));

    public LinkedFile EditOpt
    {
        get
        {
            return (LinkedFile) this.GetValue(EditOptProperty);
        }
        set
        {
            this.SetValue(EditOptProperty, value);
        }
    }

    public static readonly DependencyProperty RevitLinks2Property = DependencyProperty.Register("RevitLinks2", typeof(ObservableCollection<LinkedFile>), typeof(EditRevitLinks));

    public ObservableCollection<LinkedFile> RevitLinks2
    {
        get
        {
            return (ObservableCollection<LinkedFile>) this.GetValue(RevitLinks2Property);
        }
        set
        {
            this.SetValue(RevitLinks2Property, value);
        }
    }


    public static readonly DependencyProperty OriginalLinkedFileProperty = DependencyProperty.Register("OriginalLinkedFile", typeof(LinkedFile), typeof(EditRevitLinks));
    public LinkedFile OriginalLinkedFile
    {
        get
        {
            return (LinkedFile) this.GetValue(OriginalLinkedFileProperty);
        }
        set
        {
            this.SetValue(OriginalLinkedFileProperty, value);
        }
    }


    public static readonly DependencyProperty tmpLotJobSheetSetProperty = DependencyProperty.Register("tmpLotJobSheetSet", typeof(LinkedFile), typeof(EditRevitLinks));
    public LinkedFile tmpLotJobSheetSet
    {
        get
        {
            return (LinkedFile) this.GetValue(tmpLotJobSheetSetProperty);
        }
        set
        {
            this.SetValue(tmpLotJobSheetSetProperty, value);
        }
    }



    /// <summary>
    /// Spec file passed to every OptRule, RuleBuilder and GetOptGroups call; the constructor does
    /// not set it, so it must be assigned before rules are built or validated.
    /// </summary>
    public string lspecFile;


    public bool IsDirty = false;

    public bool IsValid = false;

    /// <summary>
    /// Baseline for the dirty check; the constructor sets it to an empty LinkedFile.
    /// </summary>
    public LinkedFile OriginalOpt;

    public System.Collections.ObjectModel.ObservableCollection<LinkedFile> oldvssList;









    /// <summary>
    /// Opens the rule builder seeded with the current rule text and the option groups from
    /// lspecFile; only a true dialog result writes the rebuilt rule string back into EditOpt.Rules.
    /// </summary>
    private void RuleBuilder_Click(object sender, System.Windows.RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(EditRevitLinks)}.{nameof(RuleBuilder_Click)}");
        var frm = new RuleBuilder(this.lspecFile);
        frm.Rule = new OptRule(this.lspecFile, this.EditOpt.Rules);
        frm.OptGroups = GarbeRenXml.GetOptGroups(this.lspecFile, null, null, true);
        if (frm.ShowDialog() == true)
        {
            this.EditOpt.Rules = frm.Rule.GetRuleString();
        }

        this.tbRule.Focus();
    }



    /// <summary>
    /// A new RelayCommand is built on each get, and both delegates call back into this window.
    /// </summary>
    public System.Windows.Input.ICommand OkCommand
    {
        get
        {
            return new RelayCommand((Action<object>) ((a0) => this.OkCommand_Execute(a0)), (Predicate<object>) ((a0) => this.OkCommand_CanExecute(a0)));
        }
    }

    private bool OkCommand_CanExecute(object obj)
    {
        bool dirty = false;

        // Names compare case-insensitively, and rules compare with surrounding spaces trimmed as
        // well: a name "Sheet A" equals "sheet a", and a rule " X " equals "x". A change to
        // IsChecked also counts as dirty.
        if (!(String.Compare(this.EditOpt.ExportPDFSettingsModel.Name.ToLower(), this.OriginalOpt.ExportPDFSettingsModel.Name.ToLower(), StringComparison.Ordinal) == 0
            && String.Compare(this.EditOpt.Rules.Trim().ToLower(), this.OriginalOpt.Rules.Trim().ToLower(), StringComparison.Ordinal) == 0)
            || 
            !(this.EditOpt.IsChecked == this.OriginalOpt.IsChecked))
        {
            // some change has been made to name or rule or both
            this.IsDirty = true;
        }
        else
        {
            this.IsDirty = false;
        }

        // Validation runs on every evaluation whether or not anything changed, so ErrorMessage
        // stays current while the user types.
        var tmpRule = new OptRule(this.lspecFile, this.EditOpt.Rules.Trim());
        var errRulePart = tmpRule.ValidRule(this.lspecFile);

        // if tmpRule has error
        if (errRulePart != null)
        {
            this.IsValid = false;
            this.ErrorMessage = "Rule error near ' " + errRulePart.DisplayText + " '";
            return false;
        }
        else
        {
            this.IsValid = true;
            this.ErrorMessage = "";

            // OK is enabled only when the rule is valid and something differs from OriginalOpt.
            if (this.IsDirty) return true;
            return false;
        }
    }

    private void OkCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(EditRevitLinks)}.{nameof(OkCommand_Execute)}");

        // Rewrites the rule into the form GetRuleString returns before the dialog closes with a
        // true result.
        var tmpRule = new OptRule(this.lspecFile, this.EditOpt.Rules);
        this.EditOpt.Rules = tmpRule.GetRuleString();

        this.DialogResult = true;
        this.Close();
    }


    public System.Windows.Input.ICommand CancelCommand
    {
        get
        {
            return new RelayCommand((Action<object>) ((a0) => this.CancelCommand_Execute(a0)), (Predicate<object>) ((a0) => this.CancelCommand_CanExecute(a0)));
        }
    }

    private bool CancelCommand_CanExecute(object obj)
    {
        return true;
    }

    private void CancelCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(EditRevitLinks)}.{nameof(CancelCommand_Execute)}");

        this.DialogResult = false;
        this.Close();
    }


    public EditRevitLinks(Autodesk.Revit.DB.Document doc)
    {
        this.IsDirty = false;
        this.IsValid = false;
        this.InitializeComponent();
        this.EditOpt = new LinkedFile();
        this.OriginalOpt = new LinkedFile();
        // Fills the link list from the linked files that SettingTools finds in the given Revit
        // document.
        this.RevitLinks2 = new System.Collections.ObjectModel.ObservableCollection<LinkedFile>(SettingTools.GetRevitLinkedFiles(doc));
        // Bindings in the XAML resolve against this window's own dependency properties.
        this.DataContext = this;
    }

}
