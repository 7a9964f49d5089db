/*
 * A WPF window that binds to itself and exposes its filter switches, category list, option tools
 * and their elements as dependency properties. Button clicks, grid events and commands turn into
 * requests on the shared m_Handler, and then raise m_ExEvent. Revit runs queued external events
 * later, inside its own API context, so the window never calls the Revit document directly. The
 * IsUserCheck flag, which the constructor sets up, keeps each "show all" switch in step with its
 * individual switches in both directions without the two change callbacks setting each other off.
 */
#pragma warning disable format

using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views;

[DesignerGenerated()]
public partial class OptionBrowser : System.Windows.Window, System.Windows.Markup.IComponentConnector
{
    /// <summary>
    /// External Event Handler
    /// </summary>
    public OptionBrowserHandler m_Handler;

    /// <summary>
    /// External event
    /// </summary>
    public ExternalEvent m_ExEvent;

    /// <summary>
    /// indicates the check is by user or from code
    /// </summary>
    private bool IsUserCheck;

    /// <summary>
    /// WaitingForRevit, ms-help://Autodesk.RacBase.2017/files/GUID-F62EC434-9826-4C6A-B652-5A885EA96998.htm
    /// </summary>
    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(OptionBrowser));

    /// <summary>
    /// LSpec file, ms-help://Autodesk.RacBase.2017/files/GUID-F62EC434-9826-4C6A-B652-5A885EA96998.htm
    /// </summary>
    public static readonly DependencyProperty lspecFileProperty = DependencyProperty.Register("lspecFile", typeof(string), typeof(OptionBrowser));

    /// <summary>
    /// Every option-type switch except ShowAllTypes shares OnShowOptionTypeChanged, so the master
    /// switch is recomputed whenever any of the eleven flips; WPF only calls these callbacks when
    /// the stored value actually changes.
    /// </summary>
    public static readonly DependencyProperty ShowAllTypesProperty = DependencyProperty.Register(nameof(ShowAllTypes), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowAllTypesPropertyChanged));
    public static readonly DependencyProperty ShowObjectOptionsProperty = DependencyProperty.Register(nameof(ShowObjectOptions), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowOptionTypeChanged));
    public static readonly DependencyProperty ShowLinkedFileOptionsProperty = DependencyProperty.Register(nameof(ShowLinkedFileOptions), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowOptionTypeChanged));
    public static readonly DependencyProperty ShowPropertyOptionsProperty = DependencyProperty.Register(nameof(ShowPropertyOptions), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowOptionTypeChanged));
    public static readonly DependencyProperty ShowTextOptionsProperty = DependencyProperty.Register(nameof(ShowTextOptions), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowOptionTypeChanged));
    public static readonly DependencyProperty ShowTransformOptionsProperty = DependencyProperty.Register(nameof(ShowTransformOptions), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowOptionTypeChanged));
    public static readonly DependencyProperty ShowScopeBoxOptionsProperty = DependencyProperty.Register(nameof(ShowScopeBoxOptions), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowOptionTypeChanged));
    public static readonly DependencyProperty ShowGlobalParameterOptionsProperty = DependencyProperty.Register(nameof(ShowGlobalParameterOptions), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowOptionTypeChanged));
    public static readonly DependencyProperty ShowExtOpeningAutoDimsProperty = DependencyProperty.Register(nameof(ShowExtOpeningAutoDims), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowOptionTypeChanged));
    public static readonly DependencyProperty ShowWorksetOptionsProperty = DependencyProperty.Register(nameof(ShowWorksetOptions), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowOptionTypeChanged));
    public static readonly DependencyProperty ShowIntAutoDimLinesProperty = DependencyProperty.Register(nameof(ShowIntAutoDimLines), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowOptionTypeChanged));
    public static readonly DependencyProperty ShowIntAutoDimWallOverridesProperty = DependencyProperty.Register(nameof(ShowIntAutoDimWallOverrides), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowOptionTypeChanged));

    /// <summary>
    /// Set to true by each method that raises m_ExEvent; nothing in this class sets it back, so the
    /// external handler or a binding must clear it once Revit has finished.
    /// </summary>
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

    /// <summary>
    /// Path passed to RuleBuilder and GarbeRenXml.GetOptGroups when the rule builder opens; it is
    /// not set anywhere in this class.
    /// </summary>
    public string lspecFile
    {
        get
        {
            return Conversions.ToString(GetValue(lspecFileProperty));
        }

        set
        {
            SetValue(lspecFileProperty, value);
        }
    }

    /// <summary>
    /// Master switch for the eleven option-type flags; flipping it while IsUserCheck is true copies
    /// its value into all of them.
    /// </summary>
    public bool ShowAllTypes
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowAllTypesProperty));
        }

        set
        {
            SetValue(ShowAllTypesProperty, value);
        }
    }

    /// <summary>
    /// Runs only for a change that comes from outside the sync logic. IsUserCheck is cleared first,
    /// so the eleven setters below do not re-enter OnShowOptionTypeChanged and write ShowAllTypes
    /// back while it is still being applied. The flag is restored afterwards. If you add a new
    /// option-type switch, add it to both branches here and to the check in
    /// OnShowOptionTypeChanged, or the switches fall out of sync.
    /// </summary>
    private static void OnShowAllTypesPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        OptionBrowser vOptionBrowser = (OptionBrowser)d;
        if (vOptionBrowser.IsUserCheck)
        {
            vOptionBrowser.IsUserCheck = false;
            if (vOptionBrowser.ShowAllTypes)
            {
                vOptionBrowser.ShowObjectOptions = true;
                vOptionBrowser.ShowPropertyOptions = true;
                vOptionBrowser.ShowTextOptions = true;
                vOptionBrowser.ShowTransformOptions = true;
                vOptionBrowser.ShowScopeBoxOptions = true;
                vOptionBrowser.ShowGlobalParameterOptions = true;
                vOptionBrowser.ShowExtOpeningAutoDims = true;
                vOptionBrowser.ShowWorksetOptions = true;
                vOptionBrowser.ShowIntAutoDimLines = true;
                vOptionBrowser.ShowIntAutoDimWallOverrides = true;
                vOptionBrowser.ShowLinkedFileOptions = true;
            }
            else
            {
                vOptionBrowser.ShowObjectOptions = false;
                vOptionBrowser.ShowPropertyOptions = false;
                vOptionBrowser.ShowTextOptions = false;
                vOptionBrowser.ShowTransformOptions = false;
                vOptionBrowser.ShowScopeBoxOptions = false;
                vOptionBrowser.ShowGlobalParameterOptions = false;
                vOptionBrowser.ShowExtOpeningAutoDims = false;
                vOptionBrowser.ShowWorksetOptions = false;
                vOptionBrowser.ShowIntAutoDimLines = false;
                vOptionBrowser.ShowIntAutoDimWallOverrides = false;
                vOptionBrowser.ShowLinkedFileOptions = false;
            }
            vOptionBrowser.IsUserCheck = true;
        }
    }
    /// <summary>
    /// Bound option-type switch; like its ten siblings it goes through OnShowOptionTypeChanged.
    /// </summary>
    public bool ShowObjectOptions
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowObjectOptionsProperty));
        }

        set
        {
            SetValue(ShowObjectOptionsProperty, value);
        }
    }
    public bool ShowLinkedFileOptions
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowLinkedFileOptionsProperty));
        }

        set
        {
            SetValue(ShowLinkedFileOptionsProperty, value);
        }
    }

    /// <summary>
    /// Recomputes ShowAllTypes as the AND of all eleven switches. For example, turning
    /// ShowTextOptions off while the others stay on sets ShowAllTypes to false, and turning it back
    /// on sets it to true. Clearing IsUserCheck stops that write from reaching
    /// OnShowAllTypesPropertyChanged, which would otherwise push the new value into every switch
    /// and undo the single change the user made.
    /// </summary>
    private static void OnShowOptionTypeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        OptionBrowser vOptionBrowser = (OptionBrowser)d;
        if (vOptionBrowser.IsUserCheck)
        {
            vOptionBrowser.IsUserCheck = false;
            bool vCheckShowAll;
            if (vOptionBrowser.ShowObjectOptions
                && vOptionBrowser.ShowPropertyOptions
                && vOptionBrowser.ShowTextOptions
                && vOptionBrowser.ShowTransformOptions
                && vOptionBrowser.ShowScopeBoxOptions
                && vOptionBrowser.ShowGlobalParameterOptions
                && vOptionBrowser.ShowExtOpeningAutoDims
                && vOptionBrowser.ShowWorksetOptions
                && vOptionBrowser.ShowIntAutoDimLines
                && vOptionBrowser.ShowIntAutoDimWallOverrides
                && vOptionBrowser.ShowLinkedFileOptions)
                vOptionBrowser.ShowAllTypes = true;
            else
            {
                vOptionBrowser.ShowAllTypes = false;
            }
            vOptionBrowser.IsUserCheck = true;
        }
    }
    public bool ShowPropertyOptions
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowPropertyOptionsProperty));
        }

        set
        {
            SetValue(ShowPropertyOptionsProperty, value);
        }
    }
    public bool ShowTextOptions
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowTextOptionsProperty));
        }

        set
        {
            SetValue(ShowTextOptionsProperty, value);
        }
    }

    public bool ShowTransformOptions
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowTransformOptionsProperty));
        }

        set
        {
           SetValue(ShowTransformOptionsProperty, value);
        }
    }
    public bool ShowScopeBoxOptions
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowScopeBoxOptionsProperty));
        }

        set
        {
            SetValue(ShowScopeBoxOptionsProperty, value);
        }
    }
    public bool ShowGlobalParameterOptions
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowGlobalParameterOptionsProperty));
        }

        set
        {
            SetValue(ShowGlobalParameterOptionsProperty, value);
        }
    }
    public bool ShowExtOpeningAutoDims
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowExtOpeningAutoDimsProperty));
        }

        set
        {
            SetValue(ShowExtOpeningAutoDimsProperty, value);
        }
    }

    public bool ShowWorksetOptions
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowWorksetOptionsProperty));
        }

        set
        {
            SetValue(ShowWorksetOptionsProperty, value);
        }
    }
    public bool ShowIntAutoDimLines
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowIntAutoDimLinesProperty));
        }

        set
        {
            SetValue(ShowIntAutoDimLinesProperty, value);
        }
    }

    /// <summary>
    /// ActiveViewOnly, SearchScope and ConditionContains carry no change callbacks; they are plain
    /// bound values, and other code reads them.
    /// </summary>
    public static readonly DependencyProperty ActiveViewOnlyProperty = DependencyProperty.Register(nameof(ActiveViewOnly), typeof(bool), typeof(OptionBrowser));
    public static readonly DependencyProperty SearchScopeProperty = DependencyProperty.Register(nameof(SearchScope), typeof(string), typeof(OptionBrowser));
    public static readonly DependencyProperty ConditionContainsProperty = DependencyProperty.Register(nameof(ConditionContains), typeof(string), typeof(OptionBrowser));
    public bool ShowIntAutoDimWallOverrides
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowIntAutoDimWallOverridesProperty));
        }

        set
        {
            SetValue(ShowIntAutoDimWallOverridesProperty, value);
        }
    }
    public bool ActiveViewOnly
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ActiveViewOnlyProperty));
        }

        set
        {
            SetValue(ActiveViewOnlyProperty, value);
        }
    }

    public string SearchScope
    {
        get
        {
            return Conversions.ToString(GetValue(SearchScopeProperty));
        }

        set
        {
            SetValue(SearchScopeProperty, value);
        }
    }

    /// <summary>
    /// Rule text that RuleBuilder_Click passes to OptRule to rebuild the rule, and then replaces
    /// with the edited rule string.
    /// </summary>
    public string ConditionContains
    {
        get
        {
            return Conversions.ToString(GetValue(ConditionContainsProperty));
        }

        set
        {
            SetValue(ConditionContainsProperty, value);
        }
    }
    /// <summary>
    /// Master switch for the Categories list, kept in sync by OnShowAllCategoriesPropertyChanged
    /// and Category_Click using the same IsUserCheck guard.
    /// </summary>
    public static readonly DependencyProperty ShowAllCategoriesProperty = DependencyProperty.Register(nameof(ShowAllCategories), typeof(bool), typeof(OptionBrowser), new FrameworkPropertyMetadata(OnShowAllCategoriesPropertyChanged));

    /// <summary>
    /// Copies the new ShowAllCategories value into IsChecked on every category. The guard is
    /// cleared during the loop so that category changes, and their effect on Category_Click's own
    /// write of ShowAllCategories, do not feed back into this callback.
    /// </summary>
    private static void OnShowAllCategoriesPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        OptionBrowser vOptionBrowser = (OptionBrowser)d;
        if (vOptionBrowser.IsUserCheck)
        {
            vOptionBrowser.IsUserCheck = false;
            IEnumerator<CategoryModel> enumerator = default;
            try
            {
                enumerator = vOptionBrowser.Categories.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    CategoryModel vCategory = enumerator.Current;
                    vCategory.IsChecked = vOptionBrowser.ShowAllCategories;
                }
            }
            finally
            {
                if (enumerator is object)
                {
                    enumerator.Dispose();
                }
            }
            vOptionBrowser.IsUserCheck = true;
        }
    }

    public bool ShowAllCategories
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowAllCategoriesProperty));
        }
        set
        {
            SetValue(ShowAllCategoriesProperty, value);
        }
    }

    /// <summary>
    /// Collection and selection properties are plain dependency properties with no callbacks, and
    /// the constructor fills them with empty collections. SelOptionTools and SelOptionToolElements
    /// are replaced with new instances by the grid selection handlers.
    /// </summary>
    public static readonly DependencyProperty CategoriesProperty = DependencyProperty.Register(nameof(Categories), typeof(ObservableCollection<CategoryModel>), typeof(OptionBrowser));
    public static readonly DependencyProperty OptionToolsProperty = DependencyProperty.Register(nameof(OptionTools), typeof(ObservableCollection<OptionTool>), typeof(OptionBrowser));
    public static readonly DependencyProperty SelOptionToolProperty = DependencyProperty.Register(nameof(SelOptionTool), typeof(OptionTool), typeof(OptionBrowser));
    public static readonly DependencyProperty SelOptionToolsProperty = DependencyProperty.Register(nameof(SelOptionTools), typeof(ObservableCollection<OptionTool>), typeof(OptionBrowser));
    public static readonly DependencyProperty SelOptionToolElementProperty = DependencyProperty.Register(nameof(SelOptionToolElement), typeof(Element), typeof(OptionBrowser));
    public static readonly DependencyProperty SelOptionToolElementsProperty = DependencyProperty.Register(nameof(SelOptionToolElements), typeof(ObservableCollection<Element>), typeof(OptionBrowser));

    /// <summary>
    /// Category list that the two category-sync methods walk; both expect it to be non-null, as the
    /// constructor ensures.
    /// </summary>
    public ObservableCollection<CategoryModel> Categories
    {
        get
        {
            return (ObservableCollection<CategoryModel>)GetValue(CategoriesProperty);
        }
        set
        {
            SetValue(CategoriesProperty, value);
        }
    }

    public ObservableCollection<OptionTool> OptionTools
    {
        get
        {
            return (ObservableCollection<OptionTool>)GetValue(OptionToolsProperty);
        }
        set
        {
            SetValue(OptionToolsProperty, value);
        }
    }

    /// <summary>
    /// Single tool whose Type the command and double-click checks read; nothing in this class
    /// assigns it, so it must be set through a binding before those checks run.
    /// </summary>
    public OptionTool SelOptionTool
    {
        get
        {
            return (OptionTool)GetValue(SelOptionToolProperty);
        }
        set
        {
            SetValue(SelOptionToolProperty, value);
        }
    }

    /// <summary>
    /// Rebuilt from dgOptionTools.SelectedItems on every selection change; its Count decides
    /// whether the edit and remove paths are enabled.
    /// </summary>
    public ObservableCollection<OptionTool> SelOptionTools
    {
        get
        {
            return (ObservableCollection<OptionTool>)GetValue(SelOptionToolsProperty);
        }
        set
        {
            SetValue(SelOptionToolsProperty, value);
        }
    }

    public Element SelOptionToolElement
    {
        get
        {
            return (Element)GetValue(SelOptionToolElementProperty);
        }
        set
        {
            SetValue(SelOptionToolElementProperty, value);
        }
    }

    /// <summary>
    /// Rebuilt from dgOptionToolElements.SelectedItems on each selection change; a non-empty list
    /// enables the element-level edit and remove paths.
    /// </summary>
    public ObservableCollection<Element> SelOptionToolElements
    {
        get
        {
            return (ObservableCollection<Element>)GetValue(SelOptionToolElementsProperty);
        }
        set
        {
            SetValue(SelOptionToolElementsProperty, value);
        }
    }

    /// <summary>
    /// Same request pattern as every other Revit action here. The handler's fields are filled in
    /// before Raise because Raise only queues the event, and the handler reads vOptionBrowser and
    /// request later, when Revit calls it. m_Handler and m_ExEvent must therefore be assigned
    /// before this runs.
    /// </summary>
    public void RefreshAll()
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(RefreshAll)}");
        this.WaitingForRevit = true;
        this.m_Handler.vOptionBrowser = this;
        this.m_Handler.request = OptionBrowserRequest.Refresh;
        this.m_ExEvent.Raise();
    }

    private void Refresh_Click(object sender, RoutedEventArgs e)
    {
        RefreshAll();
    }

    /// <summary>
    /// Keeps ShowAllCategories in line with the individual boxes after one is clicked. It becomes
    /// false at the first unchecked category, and true only if all are checked, or if the list is
    /// empty. IsUserCheck is cleared first so that this write does not fire
    /// OnShowAllCategoriesPropertyChanged and overwrite every category's IsChecked. The guard is
    /// restored on both the early-return path and the normal path.
    /// </summary>
    private void Category_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(Category_Click)}");
        this.IsUserCheck = false;
        IEnumerator<CategoryModel> enumerator = default;
        try
        {
            enumerator = this.Categories.GetEnumerator();
            while (enumerator.MoveNext())
            {
                CategoryModel vCategory = enumerator.Current;
                if (!vCategory.IsChecked)
                {
                    this.ShowAllCategories = false;
                    this.IsUserCheck = true;
                    return;
                }
            }
        }
        finally
        {
            if (enumerator is object)
            {
                enumerator.Dispose();
            }
        }

        this.ShowAllCategories = true;
        this.IsUserCheck = true;
    }

    /// <summary>
    /// Opens the rule editor as a modal dialog, seeded with a rule parsed from the current
    /// ConditionContains and the option groups read from lspecFile. ShowDialog returns a nullable
    /// bool, so "== true" treats both Cancel and null as "keep the old text". Focus returns to
    /// tbRule either way.
    /// </summary>
    private void RuleBuilder_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(RuleBuilder_Click)}");
        var vRuleBuilder = new RuleBuilder(this.lspecFile);
        vRuleBuilder.Rule = new OptRule(this.lspecFile, this.ConditionContains);
        vRuleBuilder.OptGroups = GarbeRenXml.GetOptGroups(this.lspecFile);
        if (vRuleBuilder.ShowDialog() == true)
            this.ConditionContains = vRuleBuilder.Rule.GetRuleString();
        tbRule.Focus();
    }

    /// <summary>
    /// Replaces SelOptionTools with a new collection holding the grid's current selection, cast to
    /// OptionTool. With nothing selected, the result is an empty collection rather than null, so
    /// the Count checks elsewhere stay valid. The enumerator is typed loosely, so it is disposed
    /// only if it implements IDisposable.
    /// </summary>
    private void dgOptionTools_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(dgOptionTools_SelectionChanged)}");
        this.SelOptionTools = new ObservableCollection<OptionTool>();
        var enumerator = default(IEnumerator);
        try
        {
            enumerator = this.dgOptionTools.SelectedItems.GetEnumerator();
            while (enumerator.MoveNext())
            {
                var vOptionTools = (OptionTool)enumerator.Current;
                this.SelOptionTools.Add(vOptionTools);
            }
        }
        finally
        {
            if (enumerator is IDisposable)
            {
                (enumerator as IDisposable).Dispose();
            }
        }
    }

    /// <summary>
    /// Same rebuild as dgOptionTools_SelectionChanged, for the element grid. Each selected row item
    /// is cast to a Revit Element.
    /// </summary>
    private void dgOptionToolElements_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(dgOptionToolElements_SelectionChanged)}");
        this.SelOptionToolElements = new ObservableCollection<Element>();
        var enumerator = default(IEnumerator);
        try
        {
            enumerator = this.dgOptionToolElements.SelectedItems.GetEnumerator();
            while (enumerator.MoveNext())
            {
                var vOptionToolElement = (Element)enumerator.Current;
                this.SelOptionToolElements.Add(vOptionToolElement);
            }
        }
        finally
        {
            if (enumerator is IDisposable)
            {
                (enumerator as IDisposable).Dispose();
            }
        }
    }

    /// <summary>
    /// Edits only when exactly one tool is selected and it is not a WorksetOption.
    /// EditOptionToolCommand_CanExecute also excludes IntAutoDimLine, but this check does not.
    /// </summary>
    private void dgOptionTools_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(dgOptionTools_MouseDoubleClick)}");
        if (this.SelOptionTools.Count == 1 && this.SelOptionTool.Type != OptionToolType.WorksetOption)
            EditOptionTool();
    }

    /// <summary>
    /// Whole-tool edit: EditSelElemsOnly is false. This is the only field that differs from
    /// EditOptionToolSelElems, which sends the same EditOptionTool request.
    /// </summary>
    private void EditOptionTool()
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(EditOptionTool)}");
        this.WaitingForRevit = true;
        this.m_Handler.vOptionBrowser = this;
        this.m_Handler.EditSelElemsOnly = false;
        this.m_Handler.request = OptionBrowserRequest.EditOptionTool;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// Needs at least one selected element, and a selected tool that is not a WorksetOption, before
    /// it requests an element-level edit.
    /// </summary>
    private void dgOptionToolElements_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(dgOptionToolElements_MouseDoubleClick)}");
        if (this.SelOptionToolElements.Count > 0 && this.SelOptionTool.Type != OptionToolType.WorksetOption)
            EditOptionToolSelElems();
    }

    /// <summary>
    /// Element-level edit: the same EditOptionTool request as EditOptionTool, with EditSelElemsOnly
    /// set to true.
    /// </summary>
    private void EditOptionToolSelElems()
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(EditOptionToolSelElems)}");
        this.WaitingForRevit = true;
        this.m_Handler.vOptionBrowser = this;
        this.m_Handler.EditSelElemsOnly = true;
        this.m_Handler.request = OptionBrowserRequest.EditOptionTool;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// Shades an element row light coral when its item's Id matches the Id of any element in
    /// SelOptionTool.ErrorElems. If ErrorElems is null, the method returns before touching the row.
    /// If ErrorElems is empty, the loop never runs and the row keeps its current background.
    /// </summary>
    private void dgOptionToolElements_LoadingRow(object sender, System.Windows.Controls.DataGridRowEventArgs e)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(dgOptionToolElements_LoadingRow)}");
        System.Windows.Controls.DataGridRow vDataGridRow = e.Row;
        if (SelOptionTool.ErrorElems is null)
            return;
        IEnumerator<Element> enumerator = default;
        try
        {
            enumerator = SelOptionTool.ErrorElems.GetEnumerator();
            while (enumerator.MoveNext())
            {
                Element vErrorElem = enumerator.Current;
                // The row item's Id is read by late binding, so the item only needs an Id
                // property. Each mismatch sets the row to white and the first match sets coral and
                // stops the loop, so a row ends up coral if any error element matches, otherwise
                // white.
                if ((ElementId)NewLateBinding.LateGet(vDataGridRow.Item, null, "Id", new object[] { }, null, null, null) == vErrorElem.Id)
                {
                    vDataGridRow.Background = new SolidColorBrush(Colors.LightCoral);
                    break;
                }
                else
                    vDataGridRow.Background = new SolidColorBrush(Colors.White);
            }
        }
        finally
        {
            if (enumerator is object)
            {
                enumerator.Dispose();
            }
        }
    }

    /// <summary>
    /// Each read builds a new RelayCommand over the same Execute and CanExecute pair, so no command
    /// state is kept between reads.
    /// </summary>
    public ICommand EditOptionToolCommand
    {
        get
        {
            return new RelayCommand(EditOptionToolCommand_Execute, EditOptionToolCommand_CanExecute);
        }
    }

    /// <summary>
    /// Whole-tool edit is allowed only for exactly one selected tool whose type is neither
    /// WorksetOption nor IntAutoDimLine.
    /// </summary>
    private bool EditOptionToolCommand_CanExecute(object obj)
    {
        if (SelOptionTools.Count == 1 && SelOptionTool.Type != OptionToolType.WorksetOption && SelOptionTool.Type != OptionToolType.IntAutoDimLine)
        {
            return true;
        }
        else
        {
            return false;
        }
    }

    private void EditOptionToolCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(EditOptionToolCommand_Execute)}");
        EditOptionTool();
    }

    /// <summary>
    /// Command form of the element-level edit, which the double-click handler on the element grid
    /// also uses.
    /// </summary>
    public ICommand EditOptionToolSelElemsCommand
    {
        get
        {
            return new RelayCommand(EditOptionToolSelElemsCommand_Execute, EditOptionToolSelElemsCommand_CanExecute);
        }
    }

    /// <summary>
    /// Needs at least one selected element, and a selected tool that is neither WorksetOption nor
    /// IntAutoDimLine.
    /// </summary>
    private bool EditOptionToolSelElemsCommand_CanExecute(object obj)
    {
        if (SelOptionToolElements.Count > 0 && SelOptionTool.Type != OptionToolType.WorksetOption && SelOptionTool.Type != OptionToolType.IntAutoDimLine)
        {
            return true;
        }
        else
        {
            return false;
        }
    }

    private void EditOptionToolSelElemsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(EditOptionToolSelElemsCommand_Execute)}");
        EditOptionToolSelElems();
    }

    /// <summary>
    /// Removal of whole tools, sent as a RemoveOptionTool request.
    /// </summary>
    public ICommand RemoveOptionToolCommand
    {
        get
        {
            return new RelayCommand(RemoveOptionToolCommand_Execute, RemoveOptionToolCommand_CanExecute);
        }
    }

    /// <summary>
    /// Unlike whole-tool edit, removal accepts more than one selected tool, but still excludes the
    /// WorksetOption and IntAutoDimLine types, judged by SelOptionTool alone.
    /// </summary>
    private bool RemoveOptionToolCommand_CanExecute(object obj)
    {
        if (SelOptionTools.Count > 0 && SelOptionTool.Type != OptionToolType.WorksetOption && SelOptionTool.Type != OptionToolType.IntAutoDimLine)
        {
            return true;
        }
        else
        {
            return false;
        }
    }

    /// <summary>
    /// Sets EditSelElemsOnly to false so that the RemoveOptionTool request covers whole tools; the
    /// element-level variant below differs only in that flag.
    /// </summary>
    private void RemoveOptionToolCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(RemoveOptionToolCommand_Execute)}");
        this.WaitingForRevit = true;
        this.m_Handler.vOptionBrowser = this;
        this.m_Handler.EditSelElemsOnly = false;
        this.m_Handler.request = OptionBrowserRequest.RemoveOptionTool;
        this.m_ExEvent.Raise();
    }
    /// <summary>
    /// Removal limited to the selected elements of the current tool.
    /// </summary>
    public ICommand RemoveOptionToolSelElemsCommand
    {
        get
        {
            return new RelayCommand(RemoveOptionToolSelElemsCommand_Execute, RemoveOptionToolSelElemsCommand_CanExecute);
        }
    }

    /// <summary>
    /// Same rule as element-level edit: at least one selected element, and a tool type other than
    /// WorksetOption or IntAutoDimLine.
    /// </summary>
    private bool RemoveOptionToolSelElemsCommand_CanExecute(object obj)
    {
        if (SelOptionToolElements.Count > 0 && SelOptionTool.Type != OptionToolType.WorksetOption && SelOptionTool.Type != OptionToolType.IntAutoDimLine)
        {
            return true;
        }
        else
        {
            return false;
        }
    }

    /// <summary>
    /// Same request as RemoveOptionToolCommand_Execute, but with EditSelElemsOnly set to true.
    /// </summary>
    private void RemoveOptionToolSelElemsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(RemoveOptionToolSelElemsCommand_Execute)}");
        this.WaitingForRevit = true;
        this.m_Handler.vOptionBrowser = this;
        this.m_Handler.EditSelElemsOnly = true;
        this.m_Handler.request = OptionBrowserRequest.RemoveOptionTool;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// Asks Revit to select the chosen elements; unlike the edit and remove commands, it has no
    /// tool-type restriction.
    /// </summary>
    public ICommand SelectOptionToolElementsCommand
    {
        get
        {
            return new RelayCommand(SelectOptionToolElementsCommand_Execute, SelectOptionToolElementsCommand_CanExecute);
        }
    }

    /// <summary>
    /// Reads the grid's SelectedItems directly rather than SelOptionToolElements, so it is enabled
    /// whenever at least one row is selected.
    /// </summary>
    private bool SelectOptionToolElementsCommand_CanExecute(object obj)
    {
        if (this.dgOptionToolElements.SelectedItems.Count < 1)
            return false;
        else
            return true;
    }

    /// <summary>
    /// Does not set EditSelElemsOnly, so that field keeps whatever value the last edit or remove
    /// request left in it.
    /// </summary>
    private void SelectOptionToolElementsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(SelectOptionToolElementsCommand_Execute)}");
        this.WaitingForRevit = true;
        this.m_Handler.vOptionBrowser = this;
        this.m_Handler.request = OptionBrowserRequest.SelectElements;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// Asks Revit to show the chosen elements; it is enabled under the same one-row-selected rule
    /// as SelectOptionToolElementsCommand.
    /// </summary>
    public ICommand ShowOptionToolElementsCommand
    {
        get
        {
            return new RelayCommand(ShowOptionToolElementsCommand_Execute, ShowOptionToolElementsCommand_CanExecute);
        }
    }

    private bool ShowOptionToolElementsCommand_CanExecute(object obj)
    {
        if (this.dgOptionToolElements.SelectedItems.Count < 1)
            return false;
        else
            return true;
    }

    /// <summary>
    /// Like SelectOptionToolElementsCommand_Execute, it leaves EditSelElemsOnly unchanged and only
    /// sets the request kind.
    /// </summary>
    private void ShowOptionToolElementsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(OptionBrowser)}.{nameof(ShowOptionToolElementsCommand_Execute)}");
        this.WaitingForRevit = true;
        this.m_Handler.vOptionBrowser = this;
        this.m_Handler.request = OptionBrowserRequest.ShowElements;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// The order of steps matters here. IsUserCheck must be true when ShowAllTypes is set, so that
    /// the callback turns on all eleven option-type switches. Setting ShowAllCategories with the
    /// guard off then skips the category loop. The guard is switched back on for normal user
    /// interaction.
    /// </summary>
    public OptionBrowser()
    {
        this.IsUserCheck = true;
        this.InitializeComponent();
        this.SearchScope = "";
        this.ConditionContains = "";
        this.OptionTools = new ObservableCollection<OptionTool>();
        this.SelOptionTools = new ObservableCollection<OptionTool>();
        SelOptionToolElements = new ObservableCollection<Element>();
        this.Categories = new ObservableCollection<CategoryModel>();
        // The bool properties start false, so this change fires OnShowAllTypesPropertyChanged,
        // which sets every option-type switch to true; their own callbacks see the guard cleared
        // and do nothing.
        this.ShowAllTypes = true;
        // With the guard off, ShowAllCategories becomes true without walking Categories, which is
        // still empty at this point.
        this.IsUserCheck = false;
        this.ShowAllCategories = true;
        this.IsUserCheck = true;
        // Bindings in the window's markup resolve against the window's own dependency properties
        // and commands.
        this.DataContext = this;
    }
}
