/*
 * Backs a WPF window, opened over a Revit document, for editing the rule conditions that send a
 * linked file to a new file path. Each of the three constructors seeds the edit models, and a
 * substring test on the link path decides whether results go into a LinkedFile (.rvt or .ifc) or a
 * CADLinkedFile (any other path). SaveCommand_CanExecute compares EditOpt with OriginalOpt and
 * checks every rule through OptRule, setting IsDirty, IsValid and ErrorMessage, which SaveAndClose
 * and the pick button then read. Saving writes each rule, normalized by OptRule.GetRuleString,
 * into the target model together with the new path and the link type of the matching link in the
 * document. Revit-side work goes through the external event kept on EditOpt; WaitingForRevit is
 * raised while that event is pending and blocks a modeless close.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace GarbeRen.Revit.Views;

public partial class EditLinkedFileOpt
{
    #region Data Members ----------------------

    /// <summary>
    /// Set from the constructor argument and replaced with the document's active view after a new
    /// element is picked.
    /// </summary>
    public View ActiveView;
    public string? lspecFile;
    /// <summary>
    /// Starts true so the first modeless close is deferred by Window_Closing; SaveAndClose clears
    /// it so its own Close calls go through at once.
    /// </summary>
    public bool RedXClose = true;
    /// <summary>
    /// IsDirty and IsValid are written as side effects of SaveCommand_CanExecute, so they are only
    /// current after WPF has re-queried the Save command.
    /// </summary>
    public bool IsDirty = false;
    public bool IsValid = false;
    /// <summary>
    /// Baseline for the change check in SaveCommand_CanExecute; conditions are compared with
    /// EditOpt's by index, so both lists must be in the same order.
    /// </summary>
    public LinkedFileOpt OriginalOpt;
    public LinkedFile OriginalOpt2;
    public CADLinkedFile OriginalOpt3;
    public RevitLinkModel? rlm;
    /// <summary>
    /// Rebuilt from ProjectTools.GetRevitLinks before each lookup, so it reflects the links present
    /// in the document at that moment.
    /// </summary>
    public ObservableCollection<RevitLinkModel> RevitLinks;
    public Document _doc;
    public ExternalCommandData commandData;

    #endregion


    #region Dependency Properties -------------

    public bool IsActiveViewLinkedFileOpt
    {
        get => (bool)GetValue(IsActiveViewLinkedFileOptProperty);
        set => SetValue(IsActiveViewLinkedFileOptProperty, value);
    }
    public static readonly DependencyProperty IsActiveViewLinkedFileOptProperty = DependencyProperty.Register(
        "IsActiveViewLinkedFileOpt", typeof(bool), typeof(EditLinkedFileOpt));


    /// <summary>
    /// When true, Window_Closing lets every close through without deferral or the waiting check.
    /// </summary>
    public bool IsModalDialog
    {
        get => (bool)GetValue(IsModalDialogProperty);
        set => SetValue(IsModalDialogProperty, value);
    }
    public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register(
        "IsModalDialog", typeof(bool), typeof(EditLinkedFileOpt));


    /// <summary>
    /// Set by RefreshLabels just before the external event is raised; while true, a modeless window
    /// refuses to close.
    /// </summary>
    public bool WaitingForRevit
    {
        get => (bool)GetValue(WaitingForRevitProperty);
        set => SetValue(WaitingForRevitProperty, value);
    }
    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register(
        "WaitingForRevit", typeof(bool), typeof(EditLinkedFileOpt));


    /// <summary>
    /// Set only by the second and third constructors; Window_Loaded looks up link types only when
    /// it is true.
    /// </summary>
    public bool EditRevitLinks
    {
        get => (bool)GetValue(EditRevitLinksProperty);
        set => SetValue(EditRevitLinksProperty, value);
    }
    public static readonly DependencyProperty EditRevitLinksProperty =
        DependencyProperty.Register(
            "EditRevitLinks",
            typeof(bool),
            typeof(EditLinkedFileOpt));

    /// <summary>
    /// Empty when the edits are valid or unchanged; otherwise holds the first validation failure
    /// found by SaveCommand_CanExecute.
    /// </summary>
    public string ErrorMessage
    {
        get => (string)GetValue(ErrorMessageProperty);
        set => SetValue(ErrorMessageProperty, value);
    }
    public static readonly DependencyProperty ErrorMessageProperty =
        DependencyProperty.Register(
            "ErrorMessage",
            typeof(string),
            typeof(EditLinkedFileOpt));


    /// <summary>
    /// Holds the conditions being edited and also carries the external event handler and event that
    /// RefreshLabels and the pick button reuse.
    /// </summary>
    public LinkedFileOpt EditOpt
    {
        get => (LinkedFileOpt)GetValue(EditOptProperty);
        set => SetValue(EditOptProperty, value);
    }
    public static readonly DependencyProperty EditOptProperty =
        DependencyProperty.Register(
            "EditOpt",
            typeof(LinkedFileOpt),
            typeof(EditLinkedFileOpt));

    /// <summary>
    /// Receives rules, paths and link type when the link path contains ".rvt" or ".ifc".
    /// </summary>
    public LinkedFile EditOpt2
    {
        get => (LinkedFile)GetValue(EditOpt2Property);
        set => SetValue(EditOpt2Property, value);
    }
    public static readonly DependencyProperty EditOpt2Property =
        DependencyProperty.Register(
            "EditOpt2",
            typeof(LinkedFile),
            typeof(EditLinkedFileOpt));


    /// <summary>
    /// Receives rules, paths and CAD link type for other link paths; the first constructor leaves
    /// it null for .rvt and .ifc paths.
    /// </summary>
    public CADLinkedFile EditOpt3
    {
        get => (CADLinkedFile)GetValue(EditOpt3Property);
        set => SetValue(EditOpt3Property, value);
    }
    public static readonly DependencyProperty EditOpt3Property =
        DependencyProperty.Register(
            "EditOpt3",
            typeof(CADLinkedFile),
            typeof(EditLinkedFileOpt));


    /// <summary>
    /// Drives the choice between EditOpt2 and EditOpt3 and is the key matched against each link's
    /// FilePath.
    /// </summary>
    public string revitLinkedFilePath
    {
        get => (string)GetValue(revitLinkedFilePathNameProperty);
        set => SetValue(revitLinkedFilePathNameProperty, value);
    }
    public static readonly DependencyProperty revitLinkedFilePathNameProperty =
        DependencyProperty.Register(
            "revitLinkedFilePath",
            typeof(string),
            typeof(EditLinkedFileOpt));

    /// <summary>
    /// Set by the second constructor and replaced with the full path chosen in the file dialog.
    /// </summary>
    public string newRevitLinkedFilePath
    {
        get => (string)GetValue(newRevitLinkedFilePathNameProperty);
        set => SetValue(newRevitLinkedFilePathNameProperty, value);
    }
    public static readonly DependencyProperty newRevitLinkedFilePathNameProperty =
        DependencyProperty.Register(
            "newRevitLinkedFilePath",
            typeof(string),
            typeof(EditLinkedFileOpt));

    public string newRules
    {
        get => (string)GetValue(newRulesProperty);
        set => SetValue(newRulesProperty, value);
    }
    public static readonly DependencyProperty newRulesProperty =
        DependencyProperty.Register(
            "newRules",
            typeof(string),
            typeof(EditLinkedFileOpt));

    public string RevitCategoryName
    {
        get => (string)GetValue(RevitCategoryNameProperty);
        set => SetValue(RevitCategoryNameProperty, value);
    }
    public static readonly DependencyProperty RevitCategoryNameProperty =
        DependencyProperty.Register(
            "RevitCategoryName",
            typeof(string),
            typeof(EditLinkedFileOpt));


    public LinkedFile OriginalLinkedFile
    {
        get => (LinkedFile)GetValue(OriginalLinkedFileProperty);
        set => SetValue(OriginalLinkedFileProperty, value);
    }
    public static readonly DependencyProperty OriginalLinkedFileProperty =
        DependencyProperty.Register(
            "OriginalLinkedFile",
            typeof(LinkedFileOpt),
            typeof(EditLinkedFileOpt));

    public LinkedFile tmpLotJobSheetSet
    {
        get => (LinkedFile)GetValue(tmpLotJobSheetSetProperty);
        set => SetValue(tmpLotJobSheetSetProperty, value);
    }
    public static readonly DependencyProperty tmpLotJobSheetSetProperty =
        DependencyProperty.Register(
            "tmpLotJobSheetSet",
            typeof(LinkedFile),
            typeof(EditLinkedFileOpt));

    #endregion


    #region Private Methods -------------------

    /// <summary>
    /// WaitingForRevit goes true before Raise so a modeless close is refused until the flag is
    /// cleared; the handler's cond is reset to null before the event is raised.
    /// </summary>
    private void RefreshLabels()
    {
        Logger.LogDebug(string.Format($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}"));

        WaitingForRevit = true;
        EditOpt.m_Handler.cond = null;
        EditOpt.m_ExEvent.Raise();
    }

    /// <summary>
    /// The link-type lookup runs only when EditRevitLinks is set and RevitCategoryName is exactly
    /// "RVT Links" or "CAD Links"; any other category skips straight to focusing the first tab.
    /// </summary>
    private void Window_Loaded(object? sender, RoutedEventArgs e)
    {

        if (EditRevitLinks == true)
        {
            if (RevitCategoryName == "RVT Links")
            {
                RevitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(_doc));

                var ndx = 0;
                foreach (LinkedFileOptCond condRow in EditOpt.Conditions.ToList())
                {
                    // The test is against the empty string only, so a null Rule or NewFilePath
                    // passes it.
                    if (EditOpt.Conditions[ndx].Rule != "" && EditOpt.Conditions[ndx].NewFilePath != "")
                    {
                        OptRule parsedRule = new OptRule(lspecFile!, EditOpt.Conditions[ndx].Rule!);
                        LinkedFileOptCtrl FilterCtrl = new LinkedFileOptCtrl(EditOpt.Conditions[ndx].NewFilePath!, EditOpt.Conditions[ndx].Rule!);

                        EditOpt2.OriginalFilePath = revitLinkedFilePath;

                        foreach (RevitLinkModel link in RevitLinks)
                        {
                            // Exact, case-sensitive string equality; the first link whose path
                            // matches supplies the type and the search stops.
                            if (link.FilePath == revitLinkedFilePath)
                            {
                                EditOpt2.RevitLinkModel2.RevitLinkType = link.RevitLinkType;
                                break;
                            }
                        }
                    }
                }
            }
            else if (RevitCategoryName == "CAD Links")
            {
                // Snapshot of the CAD links in the document, used only for this lookup.
                ObservableCollection<CADLinkModel> CADLinks = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(_doc));

                var ndx = 0;
                foreach (LinkedFileOptCond condRow in EditOpt.Conditions.ToList())
                {
                    if (EditOpt.Conditions[ndx].Rule != "" && EditOpt.Conditions[ndx].NewFilePath != "")
                    {
                        OptRule parsedRule = new OptRule(lspecFile!, EditOpt.Conditions[ndx].Rule!);
                        LinkedFileOptCtrl FilterCtrl = new LinkedFileOptCtrl(EditOpt.Conditions[ndx].NewFilePath!, EditOpt.Conditions[ndx].Rule!);

                        EditOpt3.OriginalFilePath = revitLinkedFilePath;

                        foreach (CADLinkModel link in CADLinks)
                        {
                            if (link.FilePath == revitLinkedFilePath)
                            {
                                EditOpt3.CADLinkModel2.CADLinkType = link.CADLinkType;
                                break;
                            }
                        }
                    }
                }
            }
        }
            
        // Runs on every load, whether or not any lookup took place.
        WpfFocusHelper.FocusFirstTabItem(tcConditions);
    }

    /// <summary>
    /// When the window is modeless, a close is refused while an external event is still pending in
    /// Revit, because the handler may still read this window's state. While RedXClose is true, the
    /// event is cancelled and Close is called again once the event has returned.
    /// </summary>
    private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
    {
        // Modal dialogs close directly; only modeless windows get the waiting check and the
        // deferred close.
        if (IsModalDialog == false)
        {
            if (WaitingForRevit == true)
            {
                e.Cancel = true;
                return;
            }
            // Closes that come through SaveAndClose arrive with RedXClose already false and are
            // not deferred.
            if (RedXClose == true)
            {
                e.Cancel = true;
                RedXClose = false;
                Dispatcher.BeginInvoke(new Action(Close));
            }
        }
    }

    private void Window_Closed(object sender, EventArgs e)
    {
        // Detaching the DataContext drops the XAML bindings to this window's properties once it is
        // gone.
        DataContext = null;
    }

    /// <summary>
    /// Clearing RedXClose first stops Window_Closing from intercepting the Close calls below. The
    /// .rvt/.ifc and .dwg branches mirror the two branches of SaveCommand_Execute.
    /// </summary>
    private void SaveAndClose()
    {
        Logger.LogDebug(string.Format($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}"));

        RedXClose = false;

        // Contains is case-sensitive, so a path ending in ".RVT" fails this test; if neither this
        // nor the ".dwg" test matches, nothing is written and Close is not called.
        if(revitLinkedFilePath.Contains(".rvt") || revitLinkedFilePath.Contains(".ifc"))
        {
            RevitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(_doc));

            // The prompt appears only for changed, valid edits; the && short-circuits, so
            // unchanged or invalid edits take the else branch without asking.
            if (IsDirty == true && IsValid == true && MessageBox.Show("Save changes to Linked File Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                foreach (LinkedFileOptCond condRow in EditOpt.Conditions)
                {
                    OptRule parsedRule = new OptRule(lspecFile!, condRow.Rule!);
                    LinkedFileOptCtrl FilterCtrl = new LinkedFileOptCtrl(condRow.NewFilePath!, condRow.Rule!);

                    // The condition row gets the normalized rule text that OptRule produces from
                    // the raw entry.
                    condRow.Rule = parsedRule.GetRuleString();
                    // Each pass overwrites Rules and NewFilePath, so with conditions A then B,
                    // EditOpt2 ends up holding B's rule and path.
                    EditOpt2.Rules = parsedRule.GetRuleString();

                    EditOpt2.OriginalFilePath = revitLinkedFilePath;
                    EditOpt2.NewFilePath = condRow.NewFilePath;

                    foreach (RevitLinkModel link in RevitLinks)
                    {
                        if (link.FilePath == revitLinkedFilePath)
                        {
                            EditOpt2.RevitLinkModel2.RevitLinkType = link.RevitLinkType;
                            break;
                        }
                    }
                }

                DialogResult = true;
                Close();
            }
            else
            {
                // Same writes as the Yes branch; only the DialogResult passed back to the caller
                // differs.
                foreach (LinkedFileOptCond condRow in EditOpt.Conditions)
                {
                    OptRule parsedRule = new OptRule(lspecFile!, condRow.Rule!);
                    LinkedFileOptCtrl FilterCtrl = new LinkedFileOptCtrl(condRow.NewFilePath!, condRow.Rule!);

                    condRow.Rule = parsedRule.GetRuleString();
                    EditOpt2.Rules = parsedRule.GetRuleString();

                    EditOpt2.OriginalFilePath = revitLinkedFilePath;
                    EditOpt2.NewFilePath = condRow.NewFilePath;

                    foreach (RevitLinkModel link in RevitLinks)
                    {
                        if (link.FilePath == revitLinkedFilePath)
                        {
                            EditOpt2.RevitLinkModel2.RevitLinkType = link.RevitLinkType;
                            break;
                        }
                    }
                }

                DialogResult = false;
                Close();
            }
        }
        else if(revitLinkedFilePath.Contains(".dwg"))
        {
            // CAD counterpart of the branch above, writing into EditOpt3 and matching CAD link
            // paths exactly.
            ObservableCollection<CADLinkModel> CADLinks = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(_doc));

            if (IsDirty == true && IsValid == true && MessageBox.Show("Save changes to Linked File Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                foreach (LinkedFileOptCond condRow in EditOpt.Conditions)
                {
                    OptRule parsedRule = new OptRule(lspecFile!, condRow.Rule!);
                    LinkedFileOptCtrl FilterCtrl = new LinkedFileOptCtrl(condRow.NewFilePath!, condRow.Rule!);

                    condRow.Rule = parsedRule.GetRuleString();
                    EditOpt3.Rules = parsedRule.GetRuleString();

                    EditOpt3.OriginalFilePath = revitLinkedFilePath;
                    EditOpt3.NewFilePath = condRow.NewFilePath;

                    foreach (CADLinkModel link in CADLinks)
                    {
                        if (link.FilePath == revitLinkedFilePath)
                        {
                            EditOpt3.CADLinkModel2.CADLinkType = link.CADLinkType;
                            break;
                        }
                    }
                }

                DialogResult = true;
                Close();
            }
            else
            {
                foreach (LinkedFileOptCond condRow in EditOpt.Conditions)
                {
                    OptRule parsedRule = new OptRule(lspecFile!, condRow.Rule!);
                    LinkedFileOptCtrl FilterCtrl = new LinkedFileOptCtrl(condRow.NewFilePath!, condRow.Rule!);

                    condRow.Rule = parsedRule.GetRuleString();
                    EditOpt3.Rules = parsedRule.GetRuleString();

                    EditOpt3.OriginalFilePath = revitLinkedFilePath;
                    EditOpt3.NewFilePath = condRow.NewFilePath;

                    foreach (CADLinkModel link in CADLinks)
                    {
                        if (link.FilePath == revitLinkedFilePath)
                        {
                            EditOpt3.CADLinkModel2.CADLinkType = link.CADLinkType;
                            break;
                        }
                    }
                }

                DialogResult = false;
                Close();
            }
        }
    }

    /// <summary>
    /// Lets the user pick another element in Revit and reloads the window for that element's
    /// option, after checking for unsaved edits.
    /// </summary>
    private void btnPickAnotherLinkedFileOption_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug(string.Format($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}"));

        UIDocument uidoc = new UIDocument(_doc);
        var ok = true;

        // For changed, valid edits the Yes/No answer leaves ok true either way; only answering No
        // to the discard prompt for invalid edits stops the pick.
        if (IsDirty == true)
        {
            if (IsValid == true)
            {
                if (MessageBox.Show("Save changes to Linked File Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    //continue
                }
            }
            else
            {
                if (MessageBox.Show("Discard changes to Linked File Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                    ok = false;
            }
        }

        if (ok == true)
        {
            // Proxy is this same window; hiding it during PickObject keeps it out of the way while
            // the user clicks in the Revit view.
            EditLinkedFileOpt Proxy = this;

            Proxy.Visibility = Visibility.Hidden;

            //Needed to refresh the EditLinkedFileOpt to Add/Edit the selected LinkedFile's LinkedFileOpt
            EditLinkedFiledOptHandler UpdateExecHandler = Proxy.EditOpt.m_Handler;
            // Captured before EditOpt is replaced at 468, since the freshly built option does not
            // have them; they are put back at 473.
            ExternalEvent UpdateExec = Proxy.EditOpt.m_ExEvent;

            ISelectionFilter elemFilter = new GarbeRen.Revit.SelObjectOptionFilter();
            // Only elements accepted by SelObjectOptionFilter can be picked.
            Reference myRef = uidoc.Selection.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element,
                                                        elemFilter,
                                                        "Select Object to Add/Edit Linked File Option");
            Element theElem = _doc.GetElement(myRef);

            var mySelList = new List<ElementId>();
            // The direct cast requires the picked element to be a RevitLinkInstance; any other
            // element raises InvalidCastException.
            RevitLinkInstance theLink = (RevitLinkInstance)theElem;
            Document theLinkDoc = theLink.GetLinkDocument();

            mySelList.Add(theElem.Id);
            // Selecting the picked element and refreshing the view shows the user which element
            // the option now belongs to.
            uidoc.Selection.SetElementIds(mySelList);
            uidoc.RefreshActiveView();

            Proxy.ActiveView = _doc.ActiveView;
            // EditOpt and OriginalOpt are fetched separately, so edits to EditOpt do not reach the
            // baseline used by SaveCommand_CanExecute.
            Proxy.EditOpt = OptionTools.GetLinkedFileOption(_doc, theElem);
            Proxy.EditOpt.Elems.Add(theElem);
            Proxy.OriginalOpt = OptionTools.GetLinkedFileOption(_doc, Proxy.EditOpt.Elem);
            Proxy.OriginalOpt.Elems.Add(theElem);

            Proxy.EditOpt.m_Handler = UpdateExecHandler;
            Proxy.EditOpt.m_ExEvent = UpdateExec;

            Proxy.Visibility = Visibility.Visible;
            // Raises the external event again for the new option; this is why the handler and
            // event had to be reattached first.
            RefreshLabels();
        }

        // Clears the flag on the window held by ExtApp.thisApp, whether or not a pick happened.
        if (ExtApp.thisApp.EditLinkedFileOpt != null)
            ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;
    }

    #endregion


    #region Public Commands -------------------

    public ICommand AddCondCommand
    {
        // Each read of the property builds a new RelayCommand; CanExecute always allows adding.
        get { return new RelayCommand(a => AddCondCommand_Execute(), a => AddCondCommand_CanExecute(a)); }
    }
    private bool AddCondCommand_CanExecute(object obj)
    {
        return true;
    }
    private void AddCondCommand_Execute()
    {
        Logger.LogDebug(string.Format($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}"));

        // The new row starts with an empty rule and becomes the selected condition; the Save
        // command stays disabled until its rule and path are filled in.
        var aNewRow = new LinkedFileOptCond(EditOpt, "");
        EditOpt.Conditions.Add(aNewRow);
        EditOpt.SelCond = aNewRow;
    }

    public ICommand DelCondCommand
    {
        // The command parameter is cast to a condition; a null parameter casts fine, and Remove
        // then finds nothing and returns false.
        get { return new RelayCommand(a => DelCondCommand_Execute((LinkedFileOptCond)a), a => DelCondCommand_CanExecute(a)); }
    }
    private bool DelCondCommand_CanExecute(object obj)
    {
        // Enabled while at least one condition exists, so the list can be emptied completely.
        if (EditOpt.Conditions.Count > 0)
            return true;

        return false;
    }
    private void DelCondCommand_Execute(LinkedFileOptCond cond)
    {
        Logger.LogDebug(string.Format($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}"));

        EditOpt.Conditions.Remove(cond);
    }

    public ICommand SaveCommand
    {
        get { return new RelayCommand(a => SaveCommand_Execute(), a => SaveCommand_CanExecute()); }
    }
    /// <summary>
    /// Does both change detection and validation, and writes IsDirty, IsValid and ErrorMessage each
    /// time WPF re-queries the command; EditOpt and OriginalOpt must both be set before the first
    /// query.
    /// </summary>
    private bool SaveCommand_CanExecute()
    {
        // All rows deleted while the baseline held one rule-less row counts as unchanged: Original
        // [""] against Edit [] leaves Save disabled with no error.
        if (EditOpt.Conditions.Count < 1 && OriginalOpt.Conditions.Count == 1 &&
            string.IsNullOrEmpty(OriginalOpt.Conditions[0].Rule))
        {
            IsDirty = false;
            IsValid = true;
            ErrorMessage = "";
            return false;
        }

        var ok = false;
        // Equal counts are compared row by row; a count change, say 2 rows against 3, is dirty at
        // once and skips to validation.
        if (EditOpt.Conditions.Count == OriginalOpt.Conditions.Count)
        {
            for (var ndx = 0; ndx <= EditOpt.Conditions.Count - 1; ndx++)
            {
                // Case and surrounding spaces are ignored, so " Width > 5" and "width > 5" compare
                // equal; both Rules must be non-null here, since ToLower is called on them.
                if (EditOpt.Conditions[ndx].Rule.ToLower().Trim() != OriginalOpt.Conditions[ndx].Rule.ToLower().Trim())
                {
                    ok = true;
                    break;
                }
                // Two null ParameterIds count as equal; a null on one side only counts as a
                // change.
                if (EditOpt.Conditions[ndx].ParameterId != null && OriginalOpt.Conditions[ndx].ParameterId != null)
                {
                    if (EditOpt.Conditions[ndx].ParameterId! != OriginalOpt.Conditions[ndx].ParameterId!)
                    {
                        ok = true;
                        break;
                    }
                }
                else if(EditOpt.Conditions[ndx].ParameterId == null && OriginalOpt.Conditions[ndx].ParameterId != null ||
                        EditOpt.Conditions[ndx].ParameterId != null && OriginalOpt.Conditions[ndx].ParameterId == null)
                {
                    ok = true;
                    break;
                }
                // Same null rules as ParameterId: both null is equal, one null is a change.
                if (EditOpt.Conditions[ndx].ElementId != null && OriginalOpt.Conditions[ndx].ElementId != null)
                {
                    if (EditOpt.Conditions[ndx].ElementId! != OriginalOpt.Conditions[ndx].ElementId!)
                    {
                        ok = true;
                        break;
                    }
                }
                else if (EditOpt.Conditions[ndx].ElementId == null && OriginalOpt.Conditions[ndx].ElementId != null ||
                         EditOpt.Conditions[ndx].ElementId != null && OriginalOpt.Conditions[ndx].ElementId == null)
                {
                    ok = true;
                    break;
                }
                if (EditOpt.Conditions[ndx].OptValue != OriginalOpt.Conditions[ndx].OptValue)
                {
                    ok = true;
                    break;
                }
            }

            // No row differed, so nothing needs saving: Save is disabled and no error is shown.
            if (ok == false)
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

        // Rows are checked in order and the first failure wins: an empty rule, then a rule OptRule
        // rejects, then an empty new path.
        foreach (LinkedFileOptCond condRow in EditOpt.Conditions)
        {
            if (string.IsNullOrEmpty(condRow.Rule))
            {
                IsValid = false;
                ErrorMessage = "'Rule' cannot be empty.";
                return false;
            }

            OptRule parsedRule = new OptRule(lspecFile!, condRow.Rule!);
            // ValidRule returns null for a good rule; otherwise the returned part's DisplayText
            // pinpoints the error in the message.
            RulePart? ruleStatus = parsedRule.ValidRule(lspecFile!);
            if (ruleStatus != null)
            {
                IsValid = false;
                ErrorMessage = "Rule error near ' " + ruleStatus.DisplayText + " '";
                return false;
            }

            if (string.IsNullOrEmpty(condRow.NewFilePath))
            {
                IsValid = false;
                ErrorMessage = "'New File Path' cannot be empty.";
                return false;
            }
        }

        IsValid = true;
        ErrorMessage = "";
        return true;
    }
    /// <summary>
    /// Normalizes and writes every condition, then closes with a true result; ndx runs alongside
    /// the foreach, so Conditions[ndx] is the same row as condRow.
    /// </summary>
    private void SaveCommand_Execute()
    {
        Logger.LogDebug(string.Format($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}"));

        var ndx = 0;

        // The target model is chosen by substring, not by extension. A path containing ".rvt" or
        // ".ifc" anywhere writes to EditOpt2, and any other linked file (dwg, dxf, dgn ...) writes
        // to EditOpt3.
        if (revitLinkedFilePath.Contains(".rvt") || revitLinkedFilePath.Contains(".ifc"))
        {
            // Link list is refreshed right before matching, so links added or removed since the
            // window opened are taken into account.
            RevitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(_doc));

            foreach (LinkedFileOptCond condRow in EditOpt.Conditions)
            {
                OptRule parsedRule = new OptRule(lspecFile!, condRow.Rule!);

                condRow.Rule = parsedRule.GetRuleString();
                // As in SaveAndClose, the last condition's rule and path are the ones left in
                // EditOpt2 after the loop.
                EditOpt2.Rules = parsedRule.GetRuleString();
                EditOpt.Conditions[ndx].Rule = condRow.Rule;

                EditOpt2.OriginalFilePath = revitLinkedFilePath;
                EditOpt.Conditions[ndx].NewFilePath = condRow.NewFilePath;
                EditOpt2.NewFilePath = condRow.NewFilePath;

                foreach (RevitLinkModel link in RevitLinks)
                {
                    if (link.FilePath == revitLinkedFilePath)
                    {
                        EditOpt2.RevitLinkModel2.RevitLinkType = link.RevitLinkType;
                        break;
                    }
                }

                ndx = ndx + 1;
            }

            DialogResult = true;
            Close();
        }
        else if(EditOpt3 != null)
        {
            ObservableCollection<CADLinkModel> CADLinks = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(_doc));

            foreach (LinkedFileOptCond condRow in EditOpt.Conditions)
            {
                OptRule parsedRule = new OptRule(lspecFile!, condRow.Rule!);

                condRow.Rule = parsedRule.GetRuleString();
                EditOpt3.Rules = parsedRule.GetRuleString();
                EditOpt.Conditions[ndx].Rule = condRow.Rule;

                EditOpt3.OriginalFilePath = revitLinkedFilePath;
                EditOpt.Conditions[ndx].NewFilePath = condRow.NewFilePath;
                EditOpt3.NewFilePath = condRow.NewFilePath;

                foreach (CADLinkModel link in CADLinks)
                {
                    // Substring match, unlike the exact match used for Revit links: a link path
                    // "C:\p\b.dwg" matches revitLinkedFilePath "b.dwg", and the first such link
                    // supplies the type.
                    if (link.FilePath.Contains(revitLinkedFilePath))
                    {
                        EditOpt3.CADLinkModel2.CADLinkType = link.CADLinkType;
                        break;
                    }
                }

                ndx = ndx + 1;
            }

            DialogResult = true;
            Close();
        }
    }

    public ICommand CloseCommand
    {
        get { return new RelayCommand(a => CloseCommand_Execute(), a => CloseCommand_CanExecute()); }
    }
    private bool CloseCommand_CanExecute()
    {
        return true;
    }
    /// <summary>
    /// Closes with a false DialogResult so the caller applies nothing.
    /// </summary>
    private void CloseCommand_Execute()
    {
        Logger.LogDebug(string.Format($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}"));

        DialogResult = false;
        Close();
    }

    public ICommand SelectNewFileCommand
    {
        get { return new RelayCommand(a => SelectNewFileCommand_Execute((LinkedFileOptCond)a), a => SelectNewFileCommand_CanExecute(a)); }
    }
    private bool SelectNewFileCommand_CanExecute(object obj)
    {
        return true;
    }
    /// <summary>
    /// Shows a file dialog that starts in the folder of lspecFile and stores the chosen file's full
    /// path; lspecFile must be set, since FileInfo rejects a null path.
    /// </summary>
    private void SelectNewFileCommand_Execute(LinkedFileOptCond cond)
    {
        Logger.LogDebug(string.Format($"{GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}"));

        FileInfo fInfo = new FileInfo(lspecFile!);

        System.Windows.Forms.OpenFileDialog filedlg = new System.Windows.Forms.OpenFileDialog();
        // Entries are listed in this order and the dialog's default FilterIndex is 1, so it opens
        // showing only .rvt files until the user switches filters.
        filedlg.Filter = "Autodesk Revit Project (.rvt)|*.rvt|IFC File (.ifc)|*.ifc|PDF File (.pdf)|*.pdf|DWG File (.dwg)|*.dwg|DXF File (.dxf)|*.dxf|FormIt File (.axm)|*.axm|ACIS File (.sat)|*.sat|DGN File (.dgn)|*.dgn|OBJ File (.obj)|*.obj|Rhino File (.3dm)|*.3dm|SketchUp File (.skp)|*.skp|STL File (.stl)|*.stl|All Supported Files (*.rvt, *.ifc, *.dwg, *.dwf, *.axm, *.sat, *.dgn, *.obj, *.3dm, *.skp, *.stl)|*.rvt;*.ifc;*.dwg;*.dwf;*.axm;*.sat;*.dgn;*.obj;*.3dm;*.skp;*.stl";
        filedlg.InitialDirectory = fInfo.DirectoryName;
        if (filedlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
        {
            FileInfo fileInfo = new FileInfo(filedlg.FileName);
            // FileInfo.FullName turns the chosen name into an absolute path before it is stored.
            newRevitLinkedFilePath = fileInfo.FullName;
        }
    }

    #endregion


    #region Constructor -----------------------

    /// <summary>
    /// Builds only the target model that matches the path; EditOpt and OriginalOpt are not created
    /// here, so the caller must assign both before the Save command is queried.
    /// </summary>
    public EditLinkedFileOpt(View v, Document doc, string filePath, string revitCategory)
    {
        InitializeComponent();

        ActiveView = v;
        revitLinkedFilePath = filePath;
        RevitCategoryName = revitCategory;

        // Same substring test as the save paths, so the model created here is the one
        // SaveCommand_Execute writes to.
        if (revitLinkedFilePath.Contains(".rvt") || revitLinkedFilePath.Contains(".ifc"))
        {
            EditOpt2 = new LinkedFile();
            OriginalOpt2 = new LinkedFile();
        }
        else
        {
            EditOpt3 = new CADLinkedFile();
            OriginalOpt3 = new CADLinkedFile();
        }

        _doc = doc;
        // Bindings in the XAML resolve against this window's own properties.
        DataContext = this;
    }

    /// <summary>
    /// Creates every model and stores the new path and rules for display; EditRevitLinks turns on
    /// the link-type lookup in Window_Loaded.
    /// </summary>
    public EditLinkedFileOpt(View v, Document doc, string filePath, string revitCategory, string newFilePath, string rules)
    {
        InitializeComponent();

        ActiveView = v;

        EditOpt = new LinkedFileOpt(null);
        EditOpt2 = new LinkedFile();
        EditOpt3 = new CADLinkedFile();
        OriginalOpt = new LinkedFileOpt(null);
        OriginalOpt2 = new LinkedFile();
        OriginalOpt3 = new CADLinkedFile();

        revitLinkedFilePath = filePath;
        RevitCategoryName = revitCategory;
        newRevitLinkedFilePath = newFilePath;
        newRules = rules;

        EditRevitLinks = true;

        _doc = doc;
        DataContext = this;
    }

    /// <summary>
    /// Edits a caller-supplied set of conditions; OriginalOpt keeps the conditions that
    /// LinkedFileOpt(null) starts with, so the change check compares the supplied rows against that
    /// default.
    /// </summary>
    public EditLinkedFileOpt(View v, Document doc, ObservableCollection<LinkedFileOptCond> EditOptConditions, string filePath, string revitCategory)
    {
        InitializeComponent();

        ActiveView = v;

        EditOpt = new LinkedFileOpt(null);
        EditOpt.Conditions.RemoveAt(0); //remove the default empty condition
        EditOpt.Conditions = EditOptConditions;
        EditOpt2 = new LinkedFile();
        EditOpt3 = new CADLinkedFile();
        OriginalOpt = new LinkedFileOpt(null);
        OriginalOpt2 = new LinkedFile();
        OriginalOpt3 = new CADLinkedFile();

        revitLinkedFilePath = filePath;
        RevitCategoryName = revitCategory;

        // Turns on the link-type lookup in Window_Loaded, as in the second constructor.
        EditRevitLinks = true;

        _doc = doc;
        DataContext = this;
    }

    #endregion
}
