/*
 * Runs a WPF dialog for editing a solve routine. Its dependency properties are bound from XAML,
 * and the constructor sets `DataContext = this` and fills `ApplicationMacros`. Each handler edits
 * only `tmpSolveRoutine` and reads `lspecFile`, so the caller must set both before the user
 * interacts with the dialog. The file button and the relative toggle store the routine path as
 * either absolute or relative to the spec file. The rule builder rewrites the rule string. OK is
 * enabled only while the path is non-empty and the rule validates; it closes with `DialogResult`
 * true, while Cancel just closes.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Macros;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Input;
using WinFom = System.Windows.Forms;

namespace GarbeRen.Revit.Views;

/// <summary>
/// Interaction logic for EditSolveRoutine.xaml
/// </summary>
public partial class EditSolveRoutine : Window
{
    /// <summary>
    /// Registered as a dependency property so bound text refreshes whenever `OkCommand_CanExecute`
    /// assigns it; the getter turns the stored object into a string with `Conversions.ToString`.
    /// </summary>
    public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditSolveRoutine));
    public string ErrorMessage
    {
        get { return Conversions.ToString(GetValue(ErrorMessageProperty)); }
        set { SetValue(ErrorMessageProperty, value); }
    }

    public static readonly DependencyProperty OriginalSolveRoutineProperty = DependencyProperty.Register("OriginalSolveRoutine", typeof(RevitSolveRoutine), typeof(EditSolveRoutine));
    public RevitSolveRoutine OriginalSolveRoutine
    {
        get { return (RevitSolveRoutine)GetValue(OriginalSolveRoutineProperty); }
        set { SetValue(OriginalSolveRoutineProperty, value); }
    }
    /// <summary>
    /// Working copy that every handler in this window reads and writes.
    /// </summary>
    public static readonly DependencyProperty tmpSolveRoutineProperty = DependencyProperty.Register("tmpSolveRoutine", typeof(RevitSolveRoutine), typeof(EditSolveRoutine));
    public RevitSolveRoutine tmpSolveRoutine
    {
        get { return (RevitSolveRoutine)GetValue(tmpSolveRoutineProperty); }
        set { SetValue(tmpSolveRoutineProperty, value); }
    }

    public static readonly DependencyProperty ApplicationMacrosProperty = DependencyProperty.Register("ApplicationMacros", typeof(ObservableCollection<string>), typeof(EditSolveRoutine));
    public ObservableCollection<string> ApplicationMacros
    {
        get { return (ObservableCollection<string>)GetValue(ApplicationMacrosProperty); }
        set { SetValue(ApplicationMacrosProperty, value); }
    }

    public static readonly DependencyProperty DocumentMacrosProperty = DependencyProperty.Register("DocumentMacros", typeof(ObservableCollection<string>), typeof(EditSolveRoutine));
    public ObservableCollection<string> DocumentMacros
    {
        get { return (ObservableCollection<string>)GetValue(DocumentMacrosProperty); }
        set { SetValue(DocumentMacrosProperty, value); }
    }
    
    /// <summary>
    /// Spec file path used as the base for relative routine paths and passed to `OptRule` and
    /// `GarbeRenXml`; `new FileInfo` in the handlers needs it non-null.
    /// </summary>
    public string lspecFile;

    private void FilePath_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");
        WinFom.OpenFileDialog dlg = new();
        dlg.Filter = "Dynamo files (*.dyn)|*.dyn";
        var result = dlg?.ShowDialog();
        if (result == WinFom.DialogResult.OK)
        {
            FileInfo lspecFileInfo = new(lspecFile);
            // With `IsRelativePath` set, the chosen file is stored relative to the spec file
            // instead of as the full path from the dialog.
            if (tmpSolveRoutine.IsRelativePath)
                tmpSolveRoutine.RoutinePath = Common.Tools.GetRelativePath(dlg.FileName, lspecFile);
            else
            {
                tmpSolveRoutine.RoutinePath = dlg.FileName;
            }
        }
    }

    private void RuleBuilder_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");
        Common.Views.RuleBuilder rw = new(lspecFile);
        rw.Rule = new OptRule(lspecFile, tmpSolveRoutine.Rule);
        rw.OptGroups = Common.GarbeRenXml.GetOptGroups(lspecFile);
        // `ShowDialog` returns `bool?`; a null result counts as cancel and keeps the existing
        // rule.
        if (rw.ShowDialog() ?? false)
            tmpSolveRoutine.Rule = rw.Rule.GetRuleString();
    }

    private void Ok()
    {
        Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");
        // Parsing and re-serialising stores the rule in the string form `OptRule` produces.
        OptRule rule = new(lspecFile, tmpSolveRoutine.Rule);
        tmpSolveRoutine.Rule = rule.GetRuleString();
        DialogResult = true;
        Close();
    }

    #region Commands

    public ICommand OkCommand
    {
        get
        {
            // A new `RelayCommand` is built on each read; the execute lambda casts its parameter
            // to `OptSel`.
            return new RelayCommand(a => OkCommand_Execute((OptSel)a), OkCommand_CanExecute);
        }
    }
    /// <summary>
    /// Besides answering, this sets `ErrorMessage`, so the shown message follows each requery of
    /// the command. The path check runs first: an empty path gives "Routine Path cannot be empty."
    /// and skips rule validation.
    /// </summary>
    bool OkCommand_CanExecute(object obj)
    {
        if (string.IsNullOrEmpty(tmpSolveRoutine.RoutinePath))
        {
            ErrorMessage = "Routine Path cannot be empty.";
            return false;
        }
        OptRule rule = new(lspecFile, tmpSolveRoutine.Rule); // validate rule
        // A non-null result is the rule part where validation failed; its `DisplayText` is quoted
        // in the message.
        RulePart ruleErr = rule.ValidRule(lspecFile);
        if (ruleErr != null)
        {
            ErrorMessage = "Rule error near ' " + ruleErr.DisplayText + " '";
            return false;
        }
        ErrorMessage = "";
        return true;
    }
    void OkCommand_Execute(OptSel sel)
    {
        Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");
        Ok();
    }

    public ICommand CancelCommand
    {
        get
        {
            return new RelayCommand(a => CancelCommand_Execute((OptSel)a), CancelCommand_CanExecute);
        }
    }
    bool CancelCommand_CanExecute(object obj)
    {
        return true;
    }
    void CancelCommand_Execute(OptSel sel)
    {
        Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");
        // `DialogResult` is left unset, so the caller's `ShowDialog` reports false.
        Close();
    }
    #endregion

    public EditSolveRoutine(Document doc)
    {
        InitializeComponent();
        ErrorMessage = "";
        ApplicationMacros = new ObservableCollection<string>();
        DocumentMacros = new ObservableCollection<string>();
        // Each application-level macro is listed as module name, slash, macro name; module "Tools"
        // with macro "Run" gives "Tools/Run". `DocumentMacros` is created empty here.
        MacroManager macroManager = MacroManager.GetMacroManager(doc.Application);
        foreach (MacroModule module in macroManager)
        {
            foreach (Macro macro in module)
                ApplicationMacros.Add(module.Name + "/" + macro.Name);
        }

        DataContext = this;
    }

    private void Relative_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");
        FileInfo lspecFileInfo = new(lspecFile);
        // Converts the current path into the form `IsRelativePath` now asks for. When true, an
        // absolute path is made relative to the spec file. Otherwise the relative path is joined
        // to the spec file's folder and normalised; spec `C:\a\spec.xml` with `r\x.dyn` gives
        // `C:\a\r\x.dyn`.
        if (tmpSolveRoutine.IsRelativePath)
            tmpSolveRoutine.RoutinePath = Common.Tools.GetRelativePath(tmpSolveRoutine.RoutinePath, lspecFile);
        else
            tmpSolveRoutine.RoutinePath = Path.GetFullPath(Path.Combine(lspecFileInfo.Directory.FullName, tmpSolveRoutine.RoutinePath));
    }
}
