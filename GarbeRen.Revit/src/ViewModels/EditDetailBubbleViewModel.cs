/*
 * Backs a WPF dialog that writes the name of a drafting view from a linked reference project into
 * the "DetailID" parameter of selected detail bubble annotations. A constructor resolves the
 * settings value, collects bubbles from the current selection or by prompting the user, and loads
 * the reference project's drafting views into a tree grouped by sort and then subsort. Commands
 * either act at once, set a request on the handler and raise the external event so the work runs
 * later inside Revit's API context, or, when a Window is passed as the command parameter, set its
 * DialogResult. AssignDetailToBubbles does the actual write, in one transaction over every
 * selected bubble.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
#nullable disable
namespace GarbeRen.Revit.ViewModels;

/// <summary>
/// State is kept in dependency properties so bindings see each change; as a DependencyObject, the
/// instance must be used on the thread that created it.
/// </summary>
public class EditDetailBubbleViewModel : DependencyObject
{
    public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register(nameof (ErrorMessage), typeof (string), typeof (EditDetailBubbleViewModel));
    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register(nameof (WaitingForRevit), typeof (bool), typeof (EditDetailBubbleViewModel));
    public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register(nameof (SelElemCount), typeof (int), typeof (EditDetailBubbleViewModel));
    public static readonly DependencyProperty SelBubblesProperty = DependencyProperty.Register(nameof (SelBubbles), typeof (ObservableCollection<AnnotationSymbol>), typeof (EditDetailBubbleViewModel));
    public static readonly DependencyProperty ViewDraftingGroupsProperty = DependencyProperty.Register(nameof (ViewDraftingGroups), typeof (ObservableCollection<ViewDraftingSortGroup>), typeof (EditDetailBubbleViewModel));
    public static readonly DependencyProperty MasterSetDraftingViewsProperty = DependencyProperty.Register(nameof (MasterSetDraftingViews), typeof (ObservableCollection<ViewDraftingModel>), typeof (EditDetailBubbleViewModel));
    /// <summary>
    /// The host document; the selection, the transaction and the link lookup all run against it.
    /// </summary>
    private Document activeDoc;
    /// <summary>
    /// The value GarbeRenDefaults.GetGarbeRenXML returns for the active document, passed to
    /// DetailSettingTools to find and check the reference project.
    /// </summary>
    private string lspecFile;
    public static readonly DependencyProperty SearchDetailProperty = DependencyProperty.Register(nameof (SearchDetail), typeof (string), typeof (EditDetailBubbleViewModel));
    public static readonly DependencyProperty SelDetailProperty = DependencyProperty.Register(nameof (SelDetail), typeof (ViewDraftingModel), typeof (EditDetailBubbleViewModel));
    /// <summary>
    /// The handler's request field is set before m_ExEvent is raised, so the handler knows which
    /// action to run when Revit calls it. Only the first constructor assigns these two fields, and
    /// the commands that raise the event need them.
    /// </summary>
    public EditDetailBubbleHandler m_Handler;
    public ExternalEvent m_ExEvent;
    public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register(nameof (IsModalDialog), typeof (bool), typeof (EditDetailBubbleViewModel));

    public string ErrorMessage
    {
      get => Conversions.ToString(this.GetValue(EditDetailBubbleViewModel.ErrorMessageProperty));
      set => this.SetValue(EditDetailBubbleViewModel.ErrorMessageProperty, value);
    }

    public bool WaitingForRevit
    {
      get => Conversions.ToBoolean(this.GetValue(EditDetailBubbleViewModel.WaitingForRevitProperty));
      set => this.SetValue(EditDetailBubbleViewModel.WaitingForRevitProperty, value);
    }

    public int SelElemCount
    {
      get => Conversions.ToInteger(this.GetValue(EditDetailBubbleViewModel.SelElemCountProperty));
      set => this.SetValue(EditDetailBubbleViewModel.SelElemCountProperty, value);
    }

    public ObservableCollection<AnnotationSymbol> SelBubbles
    {
      get
      {
        return (ObservableCollection<AnnotationSymbol>) this.GetValue(EditDetailBubbleViewModel.SelBubblesProperty);
      }
      // Only assignments through this wrapper refresh SelElemCount; WPF bindings write the
      // dependency property directly and skip this setter. Setting null throws at Count.
      set
      {
        this.SetValue(EditDetailBubbleViewModel.SelBubblesProperty, value);
        this.SelElemCount = this.SelBubbles.Count;
      }
    }

    public ObservableCollection<ViewDraftingSortGroup> ViewDraftingGroups
    {
      get
      {
        return (ObservableCollection<ViewDraftingSortGroup>) this.GetValue(EditDetailBubbleViewModel.ViewDraftingGroupsProperty);
      }
      set => this.SetValue(EditDetailBubbleViewModel.ViewDraftingGroupsProperty, value);
    }

    public ObservableCollection<ViewDraftingModel> MasterSetDraftingViews
    {
      get
      {
        return (ObservableCollection<ViewDraftingModel>) this.GetValue(EditDetailBubbleViewModel.MasterSetDraftingViewsProperty);
      }
      set => this.SetValue(EditDetailBubbleViewModel.MasterSetDraftingViewsProperty, value);
    }

    public string SearchDetail
    {
      get => Conversions.ToString(this.GetValue(EditDetailBubbleViewModel.SearchDetailProperty));
      set => this.SetValue(EditDetailBubbleViewModel.SearchDetailProperty, value);
    }

    public ViewDraftingModel SelDetail
    {
      get => (ViewDraftingModel) this.GetValue(EditDetailBubbleViewModel.SelDetailProperty);
      set => this.SetValue(EditDetailBubbleViewModel.SelDetailProperty, value);
    }

    public bool IsModalDialog
    {
      get => Conversions.ToBoolean(this.GetValue(EditDetailBubbleViewModel.IsModalDialogProperty));
      set => this.SetValue(EditDetailBubbleViewModel.IsModalDialogProperty, value);
    }

    /// <summary>
    /// Returns without opening a transaction when no detail is chosen or no bubble is held.
    /// Otherwise every bubble is written in a single transaction; a bubble without a "DetailID"
    /// parameter makes LookupParameter return null, and the resulting exception is caught and
    /// logged. The remaining bubbles are still written, and the transaction still commits.
    /// </summary>
    public void AssignDetailToBubbles()
    {
      Logger.LogDebug($"{nameof (EditDetailBubbleViewModel)}.{nameof (AssignDetailToBubbles)}");
      if (this.SelDetail == null || !Enumerable.Any<AnnotationSymbol>((IEnumerable<AnnotationSymbol>) this.SelBubbles))
        return;
      using (Transaction tx = new Transaction(this.activeDoc, "Assign Detail To Bubbles"))
      {
        tx.Start();
        foreach (AnnotationSymbol sel in this.SelBubbles)
        {
          try
          {
            // Stores the view's name, not its element id, so the bubble refers to the drafting
            // view by name.
            sel.LookupParameter("DetailID").Set(this.SelDetail.ViewDraftingName);
          }
          catch (Exception ex)
          {
            // The VB runtime error-state calls only bracket the log call; the exception is
            // swallowed and the loop moves on.
            ProjectData.SetProjectError(ex);
            Logger.LogWarning(ex);
            ProjectData.ClearProjectError();
          }
        }
        tx.Commit();
      }
    }

    /// <summary>
    /// Reads the selection, from the active view or from the whole document, unless
    /// isIgnoreStartupSelection is set. It keeps only detail bubbles and falls back to an
    /// interactive pick when none are left. For example, a selection of one wall and two bubbles
    /// yields two SelBubbles with no prompt, while an empty or bubble-free selection opens the pick
    /// prompt.
    /// </summary>
    public void SetSelBubblesPropertyUsingSelection(
      bool isIgnoreStartupSelection = false,
      bool fromActiveView = true)
    {
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (EditDetailBubbleViewModel), (object) nameof (SetSelBubblesPropertyUsingSelection)));
      UIDocument activeUIDoc = new UIDocument(this.activeDoc);
      List<Element> selection = new List<Element>();
      if (!isIgnoreStartupSelection)
      {
        bool flag = fromActiveView;
        if (flag)
        {
          selection = ProjectTools.GetSelectionFromActiveView(activeUIDoc);
        }
        else
        {
          selection = ProjectTools.GetSelection(activeUIDoc);
        }
      }
      foreach (Element element in Enumerable.ToList<Element>((IEnumerable<Element>) selection))
      {
        // Removes any element whose category is null, and any whose category id is not -2000150
        // unless its name is exactly "DetailBubble(GarbeRen)" (&& binds tighter than ||). The loop
        // walks a ToList copy, so removing from selection mid-loop is allowed.
        if (element.Category == null || element.Category.Id.Value != -2000150L && Operators.CompareString(element.Name, "DetailBubble(GarbeRen)", false) != 0)
          selection.Remove(element);
      }
      // Also reached when isIgnoreStartupSelection is true, because the list starts empty and so
      // the user is always prompted.
      if (selection.Count < 1)
        selection = UserInput.SelectElems(activeUIDoc, (ISelectionFilter) new SelDetailBubbleFilter(), "Select Detail Bubble(s) to Assign Details from Reference Project", false);
      // A null or empty pick result leaves SelBubbles as it was, so an earlier selection survives
      // a cancelled pick.
      if (selection == null || selection.Count < 1)
        return;
      // Cast assumes every remaining element is an AnnotationSymbol. Assigning through the
      // property keeps SelElemCount in step.
      this.SelBubbles = new ObservableCollection<AnnotationSymbol>(Enumerable.Cast<AnnotationSymbol>((IEnumerable) selection));
    }

    /// <summary>
    /// Resolves the reference document from sourceLink when given, else from the settings. Without
    /// details, it lists the document's non-template drafting views whose names contain detailName,
    /// ignoring case, sorted by name. With details, the list is used in its given order. It then
    /// rebuilds the sort/subort tree. If the document cannot be obtained it returns early, and both
    /// collections keep their previous contents.
    /// </summary>
    public void RefreshViewDraftingGroups(
      string detailName = "",
      List<ViewDraftingModel> details = null,
      RevitLinkModel sourceLink = null)
    {
      Logger.LogDebug($"{nameof (EditDetailBubbleViewModel)}.{nameof (RefreshViewDraftingGroups)}");
      RevitLinkModel referenceProject = sourceLink != null ? sourceLink : DetailSettingTools.GetSelReferenceProject(this.activeDoc, this.lspecFile);
      Document refProjDoc = ProjectTools.GetDocumentFromRevitLink(this.activeDoc, referenceProject);
      if (refProjDoc == null)
        return;
      if (details == null)
      {
        List<ViewDraftingModel> viewDraftingModelList1 = new List<ViewDraftingModel>();
        foreach (ViewDrafting viewDrafting in new FilteredElementCollector(refProjDoc).OfClass(typeof (ViewDrafting)))
        {
          if (!viewDrafting.IsTemplate)
          {
            ViewDraftingModel viewDraftingModel = new ViewDraftingModel(viewDrafting);
            bool flag = false;
            // CompareString treats a null detailName like an empty one, so null or empty search
            // text matches every view and ToLower is never called on null.
            if (Operators.CompareString(detailName, "", false) == 0)
              flag = true;
            else if (viewDraftingModel.ViewDraftingName.ToLower().Contains(detailName.ToLower()))
              flag = true;
            if (flag)
              viewDraftingModelList1.Add(viewDraftingModel);
          }
        }
        IOrderedEnumerable<ViewDraftingModel> orderedEnumerable = Enumerable.OrderBy<ViewDraftingModel, string>((IEnumerable<ViewDraftingModel>) viewDraftingModelList1, (Func<ViewDraftingModel, string>) (s => s.ViewDraftingName));
        this.MasterSetDraftingViews = new ObservableCollection<ViewDraftingModel>(EnumerableExtensions.ToList<ViewDraftingModel>((IEnumerable<ViewDraftingModel>) orderedEnumerable));
      }
      else
        this.MasterSetDraftingViews = new ObservableCollection<ViewDraftingModel>((IEnumerable<ViewDraftingModel>) details);
      // The tree is rebuilt from scratch on every call, so expansion state held on the old group
      // objects is lost.
      this.ViewDraftingGroups = new ObservableCollection<ViewDraftingSortGroup>();
      // Outer level: groups by ViewSort, ordered by group name. GroupBy keeps the master list's
      // order inside each group. For example, views A(sort "01", subsort "a"), B("01","b") and
      // C("02","a") give two sort groups: "01", holding subsorts "a" and "b", and "02", holding
      // subsort "a".
      var orderedEnumerable1 = Enumerable.OrderBy(Enumerable.GroupBy((IEnumerable<ViewDraftingModel>) this.MasterSetDraftingViews, (Func<ViewDraftingModel, string>) (vdm => vdm.ViewSort), (GroupName, a) => new { GroupName, DraftingViewSortViews = a }), a => a.GroupName);
      foreach (var vdGroup in orderedEnumerable1)
      {
        ViewDraftingSortGroup sortGrouping = new ViewDraftingSortGroup(vdGroup.GroupName);
        // Inner level: within one sort group, views are split by ViewSubsort, again ordered by
        // group name.
        var orderedEnumerable2 = Enumerable.OrderBy(Enumerable.GroupBy(vdGroup.DraftingViewSortViews, (Func<ViewDraftingModel, string>) (vdm => vdm.ViewSubsort), (GroupName, a) => new { GroupName, DraftingViewSubsortViews = a }), a => a.GroupName);
        foreach (var vdSubGroup in orderedEnumerable2)
        {
          ViewDraftingSubsortGroup subsort = new ViewDraftingSubsortGroup(vdSubGroup.GroupName);
          foreach (ViewDraftingModel current in vdSubGroup.DraftingViewSubsortViews)
          {
            subsort.DraftingViews.Add(current);
            // Each view keeps a back reference to the subsort group that now holds it. This
            // reference is overwritten on each rebuild.
            current.ViewDraftingSubsortGroup = subsort;
          }
          sortGrouping.ViewDraftingSubsorts.Add(subsort);
        }
        this.ViewDraftingGroups.Add(sortGrouping);
      }
    }

    public ICommand SelectCommand
    {
      get
      {
        // Each read of a command property builds a new RelayCommand instance.
        return new RelayCommand((Action<object>) (a0 => this.SelectCommand_Execute()), new Predicate<object>(this.SelectCommand_CanExecute));
      }
    }

    private bool SelectCommand_CanExecute(object obj) => true;

    /// <summary>
    /// Sets WaitingForRevit, but nothing here clears it. The pick itself happens later, when Revit
    /// invokes the handler for the raised event.
    /// </summary>
    private void SelectCommand_Execute()
    {
      Logger.LogDebug($"{nameof (EditDetailBubbleViewModel)}.{nameof (SelectCommand_Execute)}");
      this.WaitingForRevit = true;
      this.m_Handler.request = EditDetailBubbleRequest.PickAnotherBubble;
      this.m_ExEvent.Raise();
    }

    public ICommand SaveCommand
    {
      get
      {
        return new RelayCommand(new Action<object>(this.SaveCommand_Execute), new Predicate<object>(this.SaveCommand_CanExecute));
      }
    }

    /// <summary>
    /// Evaluating CanExecute also updates ErrorMessage, so the message shows or clears whenever WPF
    /// requeries the command.
    /// </summary>
    private bool SaveCommand_CanExecute(object obj)
    {
      if (this.SelDetail == null)
      {
        this.ErrorMessage = "Please select a Detail.";
        return false;
      }
      this.ErrorMessage = "";
      return true;
    }

    /// <summary>
    /// The reference project is checked first; if it fails, neither path runs. A null parameter
    /// means the modeless path, which queues a Save request for the handler. Otherwise the
    /// parameter is treated as the dialog Window, and DialogResult true closes it so the caller
    /// reads the result.
    /// </summary>
    private void SaveCommand_Execute(object obj)
    {
      Logger.LogDebug($"{nameof (EditDetailBubbleViewModel)}.{nameof (SaveCommand_Execute)}");
      if (!DetailSettingTools.IsSelReferenceProjectGood(this.activeDoc, this.lspecFile))
      {
        MessageBox.Show("Please check Detail Settings.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
      }
      else if (obj == null)
      {
        this.WaitingForRevit = true;
        this.m_Handler.request = EditDetailBubbleRequest.Save;
        this.m_ExEvent.Raise();
      }
      else
      {
        Window window = obj as Window;
        window.DialogResult = new bool?(true);
      }
    }

    public ICommand CloseCommand
    {
      get
      {
        return new RelayCommand(new Action<object>(this.CloseCommand_Execute), new Predicate<object>(this.CloseCommand_CanExecute));
      }
    }

    private bool CloseCommand_CanExecute(object obj) => true;

    /// <summary>
    /// Mirrors Save without the settings check, and does not set WaitingForRevit. A window
    /// parameter closes the dialog with DialogResult false.
    /// </summary>
    private void CloseCommand_Execute(object obj)
    {
      Logger.LogDebug($"{nameof (EditDetailBubbleViewModel)}.{nameof (CloseCommand_Execute)}");
      if (obj == null)
      {
        this.m_Handler.request = EditDetailBubbleRequest.Close;
        this.m_ExEvent.Raise();
      }
      else
      {
        Window window = obj as Window;
        window.DialogResult = new bool?(false);
      }
    }

    public ICommand ExpandAllDetailsCommand
    {
      get
      {
        return new RelayCommand((Action<object>) (a0 => this.ExpandAllDetailsCommand_Execute()), (Predicate<object>) (a0 => this.ExpandAllDetailsCommand_CanExecute()));
      }
    }

    private bool ExpandAllDetailsCommand_CanExecute() => true;

    /// <summary>
    /// Sets IsExpanded on all three levels, down to each view, so nested expanders open together;
    /// CollapseAll below clears the same flags.
    /// </summary>
    private void ExpandAllDetailsCommand_Execute()
    {
      Logger.LogDebug($"{nameof (EditDetailBubbleViewModel)}.{nameof (ExpandAllDetailsCommand_Execute)}");
      foreach (ViewDraftingSortGroup current1 in this.ViewDraftingGroups)
      {
        current1.IsExpanded = true;
        foreach (ViewDraftingSubsortGroup current2 in current1.ViewDraftingSubsorts)
        {
          current2.IsExpanded = true;
          foreach (ViewDraftingModel current3 in current2.DraftingViews)
          {
            current3.IsExpanded = true;
          }
        }
      }
    }

    public ICommand CollapseAllDetailsCommand
    {
      get
      {
        return new RelayCommand((Action<object>) (a0 => this.CollapseAllDetailsCommand_Execute()), (Predicate<object>) (a0 => this.CollapseAllDetailsCommand_CanExecute()));
      }
    }

    private bool CollapseAllDetailsCommand_CanExecute() => true;

    private void CollapseAllDetailsCommand_Execute()
    {
      Logger.LogDebug($"{nameof (EditDetailBubbleViewModel)}.{nameof (CollapseAllDetailsCommand_Execute)}");
      foreach (ViewDraftingSortGroup current1 in this.ViewDraftingGroups)
      {
        current1.IsExpanded = false;
        foreach (ViewDraftingSubsortGroup current2 in current1.ViewDraftingSubsorts)
        {
          current2.IsExpanded = false;
          foreach (ViewDraftingModel current3 in current2.DraftingViews)
          {
            current3.IsExpanded = false;
          }
        }
      }
    }

    public ICommand RefreshDetailsCommand
    {
      get
      {
        return new RelayCommand(new Action<object>(this.RefreshDetailsCommand_Execute), new Predicate<object>(this.RefreshDetailsCommand_CanExecute));
      }
    }

    /// <summary>
    /// Disables Refresh while the reference project from the settings fails its check.
    /// </summary>
    private bool RefreshDetailsCommand_CanExecute(object obj)
    {
      return DetailSettingTools.IsSelReferenceProjectGood(this.activeDoc, this.lspecFile);
    }

    /// <summary>
    /// Passes the current search text, so a refresh keeps the active filter instead of showing
    /// every view.
    /// </summary>
    private void RefreshDetailsCommand_Execute(object obj)
    {
      Logger.LogDebug($"{nameof (EditDetailBubbleViewModel)}.{nameof (RefreshDetailsCommand_Execute)}");
      this.RefreshViewDraftingGroups(this.SearchDetail);
    }

    public ICommand SearchCommand
    {
      get
      {
        return new RelayCommand((Action<object>) (a0 => this.SearchCommand_Execute()), new Predicate<object>(this.SearchCommand_CanExecute));
      }
    }

    private bool SearchCommand_CanExecute(object obj) => true;

    /// <summary>
    /// Makes the same call as Refresh but is always enabled. A reference document that cannot be
    /// found is handled by the early return in RefreshViewDraftingGroups.
    /// </summary>
    private void SearchCommand_Execute()
    {
      Logger.LogDebug($"{nameof (EditDetailBubbleViewModel)}.{nameof (SearchCommand_Execute)}");
      this.RefreshViewDraftingGroups(this.SearchDetail);
    }

    /// <summary>
    /// SelBubbles is set to an empty collection before the selection step, so it stays non-null
    /// when nothing is picked, which the Any check in AssignDetailToBubbles needs. A modal dialog
    /// reads the selection from the whole document; a modeless one reads it from the active view.
    /// The collections are created before the refresh so they hold empty values if the reference
    /// document cannot be resolved.
    /// </summary>
    public EditDetailBubbleViewModel(
      Document activeDoc,
      EditDetailBubbleHandler handler,
      ExternalEvent exEvent,
      bool isModelDialog = false)
    {
      this.activeDoc = activeDoc;
      this.lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.activeDoc);
      this.IsModalDialog = isModelDialog;
      this.m_Handler = handler;
      this.m_ExEvent = exEvent;
      this.SelBubbles = new ObservableCollection<AnnotationSymbol>();
      this.SetSelBubblesPropertyUsingSelection(fromActiveView: !isModelDialog);
      this.ViewDraftingGroups = new ObservableCollection<ViewDraftingSortGroup>();
      this.MasterSetDraftingViews = new ObservableCollection<ViewDraftingModel>();
      this.RefreshViewDraftingGroups();
    }

    /// <summary>
    /// Always modal and never given a handler or event; it relies on a Window being passed to Save
    /// and Close.
    /// </summary>
    public EditDetailBubbleViewModel(Document activeDoc)
    {
      this.activeDoc = activeDoc;
      this.lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.activeDoc);
      this.IsModalDialog = true;
      this.SelBubbles = new ObservableCollection<AnnotationSymbol>();
      this.SetSelBubblesPropertyUsingSelection(fromActiveView: !this.IsModalDialog);
      this.ViewDraftingGroups = new ObservableCollection<ViewDraftingSortGroup>();
      this.MasterSetDraftingViews = new ObservableCollection<ViewDraftingModel>();
      this.RefreshViewDraftingGroups();
    }

    /// <summary>
    /// Gathers no bubbles and leaves SelBubbles and MasterSetDraftingViews unset until the refresh
    /// runs. The given details are grouped in their own order, and the reference document is still
    /// resolved from sourceLink or the settings; if it is not found, ViewDraftingGroups stays
    /// empty.
    /// </summary>
    public EditDetailBubbleViewModel(
      Document activeDoc,
      List<ViewDraftingModel> details,
      RevitLinkModel sourceLink = null)
    {
      this.activeDoc = activeDoc;
      this.lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.activeDoc);
      this.ViewDraftingGroups = new ObservableCollection<ViewDraftingSortGroup>();
      this.RefreshViewDraftingGroups(details: details, sourceLink: sourceLink);
    }
  }
