/*
 * Backs a WPF window that lists option tools, their elements and category filters, and passes
 * every model operation to Revit through an external event. The filter checkboxes, search text,
 * rule string and grid selections live in dependency properties, and XAML binds to them because
 * DataContext is the window itself. Each request method sets WaitingForRevit, stores the window
 * and a request kind on m_Handler, and for edit and remove also stores whether only the selected
 * elements are meant. It then raises m_ExEvent so the handler runs later in Revit's API context.
 * The IsUserCheck flag keeps the "show all" boxes and their individual boxes in step without the
 * property callbacks re-triggering each other.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Views;

public partial class OptionBrowser : Window
{
    /// <summary>
    /// Shared request slot that every request method overwrites before raising the event. It must
    /// be assigned from outside before the first request, since nothing in this class creates it.
    /// </summary>
    public OptionBrowserHandler m_Handler;
    /// <summary>
    /// Raise only queues the handler, and Revit runs it later when it can take API calls. A second
    /// request raised before the first has run overwrites the same m_Handler fields.
    /// </summary>
    public ExternalEvent m_ExEvent;
    /// <summary>
    /// Each request method sets this to true just before raising the event; this class only ever
    /// sets it to true.
    /// </summary>
    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(OptionBrowser), new PropertyMetadata());
    public static readonly DependencyProperty lspecFileProperty = DependencyProperty.Register("lspecFile", typeof(string), typeof(OptionBrowser), new PropertyMetadata());
    /// <summary>
    /// Its callback copies a user change onto all eleven per-type flags registered below.
    /// </summary>
    public static readonly DependencyProperty ShowAllTypesProperty = DependencyProperty.Register("ShowAllTypes", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowAllTypesPropertyChanged });
    /// <summary>
    /// The eleven per-type flags, from here through ShowIntAutoDimWallOverrides, share one callback
    /// that recomputes ShowAllTypes from all of them.
    /// </summary>
    public static readonly DependencyProperty ShowObjectOptionsProperty = DependencyProperty.Register("ShowObjectOptions", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowOptionTypeChanged });
    public static readonly DependencyProperty ShowLinkedFileOptionsProperty = DependencyProperty.Register("ShowLinkedFileOptions", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowOptionTypeChanged });
    public static readonly DependencyProperty ShowPropertyOptionsProperty = DependencyProperty.Register("ShowPropertyOptions", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowOptionTypeChanged });
    public static readonly DependencyProperty ShowTextOptionsProperty = DependencyProperty.Register("ShowTextOptions", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowOptionTypeChanged });
    public static readonly DependencyProperty ShowTransformOptionsProperty = DependencyProperty.Register("ShowTransformOptions", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowOptionTypeChanged });
    public static readonly DependencyProperty ShowScopeBoxOptionsProperty = DependencyProperty.Register("ShowScopeBoxOptions", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowOptionTypeChanged });
    public static readonly DependencyProperty ShowGlobalParameterOptionsProperty = DependencyProperty.Register("ShowGlobalParameterOptions", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowOptionTypeChanged });
    public static readonly DependencyProperty ShowExtOpeningAutoDimsProperty = DependencyProperty.Register("ShowExtOpeningAutoDims", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowOptionTypeChanged });
    public static readonly DependencyProperty ShowWorksetOptionsProperty = DependencyProperty.Register("ShowWorksetOptions", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowOptionTypeChanged });
    public static readonly DependencyProperty ShowIntAutoDimLinesProperty = DependencyProperty.Register("ShowIntAutoDimLines", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowOptionTypeChanged });
    public static readonly DependencyProperty ShowIntAutoDimWallOverridesProperty = DependencyProperty.Register("ShowIntAutoDimWallOverrides", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowOptionTypeChanged });
    public static readonly DependencyProperty ActiveViewOnlyProperty = DependencyProperty.Register("ActiveViewOnly", typeof(bool), typeof(OptionBrowser), new PropertyMetadata());
    public static readonly DependencyProperty SearchScopeProperty = DependencyProperty.Register("SearchScope", typeof(string), typeof(OptionBrowser), new PropertyMetadata());
    /// <summary>
    /// Holds the rule string; RuleBuilder_Click seeds the dialog from it and writes the dialog's
    /// result back into it.
    /// </summary>
    public static readonly DependencyProperty ConditionContainsProperty = DependencyProperty.Register("ConditionContains", typeof(string), typeof(OptionBrowser), new PropertyMetadata());
    /// <summary>
    /// Its callback pushes a user change onto every category; Category_Click sets it the other way,
    /// from the categories.
    /// </summary>
    public static readonly DependencyProperty ShowAllCategoriesProperty = DependencyProperty.Register("ShowAllCategories", typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata { PropertyChangedCallback = OnShowAllCategoriesPropertyChanged });
    public static readonly DependencyProperty CategoriesProperty = DependencyProperty.Register("Categories", typeof(System.Collections.ObjectModel.ObservableCollection<CategoryModel>), typeof(OptionBrowser), new PropertyMetadata());
    public static readonly DependencyProperty OptionToolsProperty = DependencyProperty.Register("OptionTools", typeof(System.Collections.ObjectModel.ObservableCollection<OptionTool>), typeof(OptionBrowser), new PropertyMetadata());
    public static readonly DependencyProperty SelOptionToolProperty = DependencyProperty.Register("SelOptionTool", typeof(OptionTool), typeof(OptionBrowser), new PropertyMetadata());
    /// <summary>
    /// Replaced with a new collection on each grid selection change rather than edited in place.
    /// </summary>
    public static readonly DependencyProperty SelOptionToolsProperty = DependencyProperty.Register("SelOptionTools", typeof(System.Collections.ObjectModel.ObservableCollection<OptionTool>), typeof(OptionBrowser), new PropertyMetadata());
    public static readonly DependencyProperty SelOptionToolElementProperty = DependencyProperty.Register("SelOptionToolElement", typeof(Element), typeof(OptionBrowser), new PropertyMetadata());
    public static readonly DependencyProperty SelOptionToolElementsProperty = DependencyProperty.Register("SelOptionToolElements", typeof(System.Collections.ObjectModel.ObservableCollection<Element>), typeof(OptionBrowser), new PropertyMetadata());
    /// <summary>
    /// True while a change comes from the user. The three callbacks act only when it is true, and
    /// they clear it during their own cascaded sets, so ShowAllTypes setting ShowTextOptions does
    /// not re-enter OnShowOptionTypeChanged. Every path shown that clears it sets it back to true.
    /// </summary>
    private bool IsUserCheck;

    public bool WaitingForRevit
    {
        get => (bool)GetValue(WaitingForRevitProperty);
        set => SetValue(WaitingForRevitProperty, value);
    }

    /// <summary>
    /// Passed unchanged to RuleBuilder, OptRule and GarbeRenXml.GetOptGroups in RuleBuilder_Click.
    /// </summary>
    public string lspecFile
    {
        get => (string)GetValue(lspecFileProperty);
        set => SetValue(lspecFileProperty, value);
    }

    public bool ShowAllTypes
    {
        get => (bool)GetValue(ShowAllTypesProperty);
        set => SetValue(ShowAllTypesProperty, value);
    }

    /// <summary>
    /// WPF calls this only when ShowAllTypes actually changes value. With the guard down, it copies
    /// the new value to all eleven type flags, and their own callback sees IsUserCheck false and
    /// does nothing, so ShowAllTypes is not recomputed halfway through. Example: unticking "all"
    /// while every flag is true turns all eleven false in one pass.
    /// </summary>
    private static void OnShowAllTypesPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        OptionBrowser optionBrowser = (OptionBrowser)d;

        // A false guard here means OnShowOptionTypeChanged is the one setting ShowAllTypes, and
        // the flags already hold the state it was computed from.
        if (optionBrowser.IsUserCheck)
        {
            optionBrowser.IsUserCheck = false;
            if (optionBrowser.ShowAllTypes)
            {
                optionBrowser.ShowObjectOptions = true;
                optionBrowser.ShowPropertyOptions = true;
                optionBrowser.ShowTextOptions = true;
                optionBrowser.ShowTransformOptions = true;
                optionBrowser.ShowScopeBoxOptions = true;
                optionBrowser.ShowGlobalParameterOptions = true;
                optionBrowser.ShowExtOpeningAutoDims = true;
                optionBrowser.ShowWorksetOptions = true;
                optionBrowser.ShowIntAutoDimLines = true;
                optionBrowser.ShowIntAutoDimWallOverrides = true;
                optionBrowser.ShowLinkedFileOptions = true;
            }
            else
            {
                optionBrowser.ShowObjectOptions = false;
                optionBrowser.ShowPropertyOptions = false;
                optionBrowser.ShowTextOptions = false;
                optionBrowser.ShowTransformOptions = false;
                optionBrowser.ShowScopeBoxOptions = false;
                optionBrowser.ShowGlobalParameterOptions = false;
                optionBrowser.ShowExtOpeningAutoDims = false;
                optionBrowser.ShowWorksetOptions = false;
                optionBrowser.ShowIntAutoDimLines = false;
                optionBrowser.ShowIntAutoDimWallOverrides = false;
                optionBrowser.ShowLinkedFileOptions = false;
            }
            optionBrowser.IsUserCheck = true;
        }
    }

    public bool ShowObjectOptions
    {
        get => (bool)GetValue(ShowObjectOptionsProperty);
        set => SetValue(ShowObjectOptionsProperty, value);
    }

    public bool ShowLinkedFileOptions
    {
        get => (bool)GetValue(ShowLinkedFileOptionsProperty);
        set => SetValue(ShowLinkedFileOptionsProperty, value);
    }

    /// <summary>
    /// Called for any of the eleven type flags. It sets ShowAllTypes true only when every flag is
    /// true, and false otherwise. Unticking just ShowWorksetOptions turns it false; ticking it
    /// again while the other ten are on turns it back true. The guard stops ShowAllTypes' callback
    /// from then overwriting all eleven flags.
    /// </summary>
    private static void OnShowOptionTypeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        OptionBrowser optionBrowser = (OptionBrowser)d;

        if (optionBrowser.IsUserCheck)
        {
            optionBrowser.IsUserCheck = false;
            if (optionBrowser.ShowObjectOptions &&
                optionBrowser.ShowPropertyOptions &&
                optionBrowser.ShowTextOptions &&
                optionBrowser.ShowTransformOptions &&
                optionBrowser.ShowScopeBoxOptions &&
                optionBrowser.ShowGlobalParameterOptions &&
                optionBrowser.ShowExtOpeningAutoDims &&
                optionBrowser.ShowWorksetOptions &&
                optionBrowser.ShowIntAutoDimLines &&
                optionBrowser.ShowIntAutoDimWallOverrides &&
                optionBrowser.ShowLinkedFileOptions)
                optionBrowser.ShowAllTypes = true;
            else
            {
                optionBrowser.ShowAllTypes = false;
            }
            optionBrowser.IsUserCheck = true;
        }
    }

    public bool ShowPropertyOptions
    {
        get => (bool)GetValue(ShowPropertyOptionsProperty);
        set => SetValue(ShowPropertyOptionsProperty, value);
    }

    public bool ShowTextOptions
    {
        get => (bool)GetValue(ShowTextOptionsProperty);
        set => SetValue(ShowTextOptionsProperty, value);
    }

    public bool ShowTransformOptions
    {
        get => (bool)GetValue(ShowTransformOptionsProperty);
        set => SetValue(ShowTransformOptionsProperty, value);
    }

    public bool ShowScopeBoxOptions
    {
        get => (bool)GetValue(ShowScopeBoxOptionsProperty);
        set => SetValue(ShowScopeBoxOptionsProperty, value);
    }

    public bool ShowGlobalParameterOptions
    {
        get => (bool)GetValue(ShowGlobalParameterOptionsProperty);
        set => SetValue(ShowGlobalParameterOptionsProperty, value);
    }

    public bool ShowExtOpeningAutoDims
    {
        get => (bool)GetValue(ShowExtOpeningAutoDimsProperty);
        set => SetValue(ShowExtOpeningAutoDimsProperty, value);
    }

    public bool ShowWorksetOptions
    {
        get => (bool)GetValue(ShowWorksetOptionsProperty);
        set => SetValue(ShowWorksetOptionsProperty, value);
    }

    public bool ShowIntAutoDimLines
    {
        get => (bool)GetValue(ShowIntAutoDimLinesProperty);
        set => SetValue(ShowIntAutoDimLinesProperty, value);
    }

    public bool ShowIntAutoDimWallOverrides
    {
        get => (bool)GetValue(ShowIntAutoDimWallOverridesProperty);
        set => SetValue(ShowIntAutoDimWallOverridesProperty, value);
    }

    public bool ActiveViewOnly
    {
        get => (bool)GetValue(ActiveViewOnlyProperty);
        set => SetValue(ActiveViewOnlyProperty, value);
    }

    public string SearchScope
    {
        get => (string)GetValue(SearchScopeProperty);
        set => SetValue(SearchScopeProperty, value);
    }

    public string ConditionContains
    {
        get => (string)GetValue(ConditionContainsProperty);
        set => SetValue(ConditionContainsProperty, value);
    }

    public bool ShowAllCategories
    {
        get => (bool)GetValue(ShowAllCategoriesProperty);
        set => SetValue(ShowAllCategoriesProperty, value);
    }

    /// <summary>
    /// On a user toggle of the summary box, copies its value to IsChecked of each category.
    /// Category_Click sets this property with the guard down, so a summary recomputed from the
    /// categories is never pushed back onto them.
    /// </summary>
    private static void OnShowAllCategoriesPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        OptionBrowser optionBrowser = (OptionBrowser)d;

        if (optionBrowser.IsUserCheck)
        {
            optionBrowser.IsUserCheck = false;
            foreach (CategoryModel item in optionBrowser.Categories)
            {
                item.IsChecked = optionBrowser.ShowAllCategories;
            }
            optionBrowser.IsUserCheck = true;
        }
    }

    public System.Collections.ObjectModel.ObservableCollection<CategoryModel> Categories
    {
        get => (System.Collections.ObjectModel.ObservableCollection<CategoryModel>)GetValue(CategoriesProperty);
        set => SetValue(CategoriesProperty, value);
    }

    public System.Collections.ObjectModel.ObservableCollection<OptionTool> OptionTools
    {
        get => (System.Collections.ObjectModel.ObservableCollection<OptionTool>)GetValue(OptionToolsProperty);
        set => SetValue(OptionToolsProperty, value);
    }

    public OptionTool SelOptionTool
    {
        get => (OptionTool)GetValue(SelOptionToolProperty);
        set => SetValue(SelOptionToolProperty, value);
    }

    public System.Collections.ObjectModel.ObservableCollection<OptionTool> SelOptionTools
    {
        get => (System.Collections.ObjectModel.ObservableCollection<OptionTool>)GetValue(SelOptionToolsProperty);
        set => SetValue(SelOptionToolsProperty, value);
    }

    public Element SelOptionToolElement
    {
        get => (Element)GetValue(SelOptionToolElementProperty);
        set => SetValue(SelOptionToolElementProperty, value);
    }

    public System.Collections.ObjectModel.ObservableCollection<Element> SelOptionToolElements
    {
        get => (System.Collections.ObjectModel.ObservableCollection<Element>)GetValue(SelOptionToolElementsProperty);
        set => SetValue(SelOptionToolElementsProperty, value);
    }

    /// <summary>
    /// Also callable from outside the window. It queues a Refresh request, and the reloaded data
    /// arrives only after Revit runs the handler, not when this returns.
    /// </summary>
    public void RefreshAll()
    {
        Logger.LogDebug("OptionBrowser.RefreshAll", null);

        this.WaitingForRevit = true;
        m_Handler.vOptionBrowser = this;
        m_Handler.request = OptionBrowserRequest.Refresh;
        m_ExEvent.Raise();
    }

    private void Refresh_Click(object sender, RoutedEventArgs e)
    {
        RefreshAll();
    }

    /// <summary>
    /// Recomputes the summary box after a category click. It becomes false as soon as one category
    /// is unchecked, and true if none is, which includes an empty Categories. The guard is down
    /// while setting it, so OnShowAllCategoriesPropertyChanged does not re-apply the value to all
    /// categories, and it is restored on both exits.
    /// </summary>
    private void Category_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug("OptionBrowser.Category_Click", null);

        IsUserCheck = false;
        foreach (CategoryModel cm in Categories)
        {
            if (cm.IsChecked == false)
            {
                ShowAllCategories = false;
                IsUserCheck = true;
                return;
            }
        }
        ShowAllCategories = true;
        IsUserCheck = true;
    }

    /// <summary>
    /// Opens the rule editor modally, seeded with the current ConditionContains parsed against
    /// lspecFile and with option groups from the same file.
    /// </summary>
    private void RuleBuilder_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug("OptionBrowser.RuleBuilder_Click", null);

        RuleBuilder vRuleBuilder = new RuleBuilder(lspecFile);
        vRuleBuilder.Rule = new OptRule(lspecFile, this.ConditionContains);
        vRuleBuilder.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);

        // The rule text is replaced only when the dialog returns true, but focus goes back to the
        // rule box either way.
        if (vRuleBuilder.ShowDialog() == true) this.ConditionContains = vRuleBuilder.Rule.GetRuleString();
        tbRule.Focus();
    }

    /// <summary>
    /// Rebuilds SelOptionTools from the grid's current SelectedItems, in that order, so a bound
    /// consumer sees a new property value on each change.
    /// </summary>
    private void dgOptionTools_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        Logger.LogDebug("OptionBrowser.dgOptionTools_SelectionChanged", null);

        SelOptionTools = new System.Collections.ObjectModel.ObservableCollection<OptionTool>();
        foreach (object SelType in dgOptionTools.SelectedItems)
        {
            SelOptionTools.Add((OptionTool)SelType);
        }
    }

    /// <summary>
    /// Same rebuild for the element grid, feeding SelOptionToolElements, which the element-level
    /// edit and remove checks count.
    /// </summary>
    private void dgOptionToolElements_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        Logger.LogDebug("OptionBrowser.dgOptionToolElements_SelectionChanged", null);

        SelOptionToolElements = new System.Collections.ObjectModel.ObservableCollection<Element>();
        foreach (object SelType in dgOptionToolElements.SelectedItems)
        {
            SelOptionToolElements.Add((Element)SelType);
        }
    }

    /// <summary>
    /// Edits only with exactly one tool selected whose type is not a workset option. Unlike
    /// EditOptionToolCommand, this check does not exclude IntAutoDimLine.
    /// </summary>
    private void dgOptionTools_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug("OptionBrowser.dgOptionTools_MouseDoubleClick", null);

        if (SelOptionTools.Count == 1 && SelOptionTool.Type != OptionToolType.WorksetOption) EditOptionTool();
    }

    /// <summary>
    /// Queues an EditOptionTool request with EditSelElemsOnly false. EditOptionToolSelElems sends
    /// the same request kind with it true.
    /// </summary>
    private void EditOptionTool()
    {
        Logger.LogDebug("OptionBrowser.EditOptionTool", null);

        this.WaitingForRevit = true;
        m_Handler.vOptionBrowser = this;
        m_Handler.EditSelElemsOnly = false;
        m_Handler.request = OptionBrowserRequest.EditOptionTool;
        m_ExEvent.Raise();
    }

    /// <summary>
    /// Needs at least one selected element and a selected tool whose type is not a workset option.
    /// </summary>
    private void dgOptionToolElements_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug("OptionBrowser.dgOptionToolElements_MouseDoubleClick", null);

        if (SelOptionToolElements.Count > 0 && SelOptionTool.Type != OptionToolType.WorksetOption) EditOptionToolSelElems();
    }

    private void EditOptionToolSelElems()
    {
        Logger.LogDebug("OptionBrowser.EditOptionToolSelElems", null);

        this.WaitingForRevit = true;
        m_Handler.vOptionBrowser = this;
        m_Handler.EditSelElemsOnly = true;
        m_Handler.request = OptionBrowserRequest.EditOptionTool;
        m_ExEvent.Raise();
    }

    /// <summary>
    /// Tints a row light coral when its item's Id equals the Id of any element in
    /// SelOptionTool.ErrorElems. The item is read through dynamic, so it only needs an Id
    /// convertible to ElementId at run time. Null or empty ErrorElems leaves the row's background
    /// as it was.
    /// </summary>
    private void dgOptionToolElements_LoadingRow(object sender, DataGridRowEventArgs e)
    {
        Logger.LogDebug("OptionBrowser.dgOptionToolElements_LoadingRow", null);

        DataGridRow drow = e.Row;
        if (SelOptionTool.ErrorElems == null) return;
        // A non-matching error element paints the row white, but a later match overwrites it with
        // coral and stops the loop, so the final colour is coral if any element matches. With
        // errors A and B and a row for B, the row goes white, then coral.
        foreach (Element errorElem in SelOptionTool.ErrorElems)
        {
            if ((ElementId)((dynamic)drow.Item).Id == errorElem.Id)
            {
                drow.Background = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.LightCoral);
                break;
            }
            else drow.Background = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
        }
    }

    /// <summary>
    /// Each read builds a new RelayCommand around this window's methods. CanExecute reads the
    /// current selection properties whenever it is queried.
    /// </summary>
    public ICommand EditOptionToolCommand
    {
        get { return new RelayCommand(EditOptionToolCommand_Execute, EditOptionToolCommand_CanExecute); }
    }

    /// <summary>
    /// Allows an edit only for exactly one selected tool that is neither a workset option nor an
    /// IntAutoDimLine. The count comes from SelOptionTools, while the type comes from
    /// SelOptionTool.
    /// </summary>
    private bool EditOptionToolCommand_CanExecute(object obj)
    {
        if (SelOptionTools.Count == 1 &&
            SelOptionTool.Type != OptionToolType.WorksetOption &&
            SelOptionTool.Type != OptionToolType.IntAutoDimLine) return true;
        return false;
    }

    private void EditOptionToolCommand_Execute(object obj)
    {
        Logger.LogDebug("OptionBrowser.EditOptionToolCommand_Execute", null);

        EditOptionTool();
    }

    public ICommand EditOptionToolSelElemsCommand
    {
        get { return new RelayCommand(EditOptionToolSelElemsCommand_Execute, EditOptionToolSelElemsCommand_CanExecute); }
    }

    /// <summary>
    /// Element-level edit needs at least one selected element and excludes the same two tool types.
    /// </summary>
    private bool EditOptionToolSelElemsCommand_CanExecute(object obj)
    {
        if (SelOptionToolElements.Count > 0 &&
            SelOptionTool.Type != OptionToolType.WorksetOption &&
            SelOptionTool.Type != OptionToolType.IntAutoDimLine) return true;
        return false;
    }

    private void EditOptionToolSelElemsCommand_Execute(object obj)
    {
        Logger.LogDebug("OptionBrowser.EditOptionToolSelElemsCommand_Execute", null);

        EditOptionToolSelElems();
    }

    public ICommand RemoveOptionToolCommand
    {
        get { return new RelayCommand(RemoveOptionToolCommand_Execute, RemoveOptionToolCommand_CanExecute); }
    }

    /// <summary>
    /// Removal, unlike editing, accepts several selected tools, but the type test looks at
    /// SelOptionTool only.
    /// </summary>
    private bool RemoveOptionToolCommand_CanExecute(object obj)
    {
        if (SelOptionTools.Count > 0 &&
            SelOptionTool.Type != OptionToolType.WorksetOption &&
            SelOptionTool.Type != OptionToolType.IntAutoDimLine) return true;
        return false;
    }

    /// <summary>
    /// Queues RemoveOptionTool with EditSelElemsOnly false; RemoveOptionToolSelElemsCommand_Execute
    /// sends the same request with it true.
    /// </summary>
    private void RemoveOptionToolCommand_Execute(object obj)
    {
        Logger.LogDebug("OptionBrowser.RemoveOptionToolCommand_Execute", null);

        this.WaitingForRevit = true;
        m_Handler.vOptionBrowser = this;
        m_Handler.EditSelElemsOnly = false;
        m_Handler.request = OptionBrowserRequest.RemoveOptionTool;
        m_ExEvent.Raise();
    }

    public ICommand RemoveOptionToolSelElemsCommand
    {
        get { return new RelayCommand(RemoveOptionToolSelElemsCommand_Execute, RemoveOptionToolSelElemsCommand_CanExecute); }
    }

    /// <summary>
    /// Needs at least one selected element and excludes the same two tool types as the other
    /// element-level commands.
    /// </summary>
    private bool RemoveOptionToolSelElemsCommand_CanExecute(object obj)
    {
        if (SelOptionToolElements.Count > 0 &&
            SelOptionTool.Type != OptionToolType.WorksetOption &&
            SelOptionTool.Type != OptionToolType.IntAutoDimLine) return true;
        return false;
    }

    private void RemoveOptionToolSelElemsCommand_Execute(object obj)
    {
        Logger.LogDebug("OptionBrowser.RemoveOptionToolSelElemsCommand_Execute", null);

        this.WaitingForRevit = true;
        m_Handler.vOptionBrowser = this;
        m_Handler.EditSelElemsOnly = true;
        m_Handler.request = OptionBrowserRequest.RemoveOptionTool;
        m_ExEvent.Raise();
    }

    public ICommand SelectOptionToolElementsCommand
    {
        get { return new RelayCommand(SelectOptionToolElementsCommand_Execute, SelectOptionToolElementsCommand_CanExecute); }
    }

    /// <summary>
    /// Enabled from the element grid's own SelectedItems rather than SelOptionToolElements, and
    /// with no tool-type restriction.
    /// </summary>
    private bool SelectOptionToolElementsCommand_CanExecute(object obj)
    {
        if (dgOptionToolElements.SelectedItems.Count < 1) return false;
        return true;
    }

    /// <summary>
    /// Does not touch EditSelElemsOnly, so it keeps whatever the last edit or remove request set.
    /// </summary>
    private void SelectOptionToolElementsCommand_Execute(object obj)
    {
        Logger.LogDebug("OptionBrowser.SelectOptionToolElementsCommand_Execute", null);

        this.WaitingForRevit = true;
        m_Handler.vOptionBrowser = this;
        m_Handler.request = OptionBrowserRequest.SelectElements;
        m_ExEvent.Raise();
    }

    public ICommand ShowOptionToolElementsCommand
    {
        get { return new RelayCommand(ShowOptionToolElementsCommand_Execute, ShowOptionToolElementsCommand_CanExecute); }
    }

    /// <summary>
    /// Same enabling rule as SelectOptionToolElementsCommand: at least one row selected in the
    /// element grid.
    /// </summary>
    private bool ShowOptionToolElementsCommand_CanExecute(object obj)
    {
        if (dgOptionToolElements.SelectedItems.Count < 1) return false;
        return true;
    }

    /// <summary>
    /// Sends ShowElements instead of SelectElements, and likewise leaves EditSelElemsOnly as last
    /// set.
    /// </summary>
    private void ShowOptionToolElementsCommand_Execute(object obj)
    {
        Logger.LogDebug("OptionBrowser.ShowOptionToolElementsCommand_Execute", null);

        this.WaitingForRevit = true;
        m_Handler.vOptionBrowser = this;
        m_Handler.request = OptionBrowserRequest.ShowElements;
        m_ExEvent.Raise();
    }

    /// <summary>
    /// Order matters here. IsUserCheck starts true, so setting ShowAllTypes true runs its callback
    /// and ticks all eleven type flags, which start false. The guard is then lowered for
    /// ShowAllCategories so its callback skips the category loop. DataContext is set last, pointing
    /// the XAML bindings at this window's properties.
    /// </summary>
    public OptionBrowser()
    {
        this.IsUserCheck = true;
        InitializeComponent();
        // Text and collections start empty rather than null, so the Count checks in the command
        // guards and the category loops have a value before the first refresh.
        this.SearchScope = "";
        this.ConditionContains = "";
        this.OptionTools = new System.Collections.ObjectModel.ObservableCollection<OptionTool>();
        this.SelOptionTools = new System.Collections.ObjectModel.ObservableCollection<OptionTool>();
        this.SelOptionToolElements = new System.Collections.ObjectModel.ObservableCollection<Element>();
        this.Categories = new System.Collections.ObjectModel.ObservableCollection<CategoryModel>();
        this.ShowAllTypes = true;
        IsUserCheck = false;
        this.ShowAllCategories = true;
        this.IsUserCheck = true;
        this.DataContext = this;
    }
}
