/*
 * Hosts a WPF panel in a Revit add-in where the user picks how a solve is previewed: 3D only, 3D
 * with the active view, 3D with selected solve views, or 3D with all plans. Each choice has a
 * radio button and a matching bool dependency property. The main constructor stores the Revit
 * document and spec-file path, and RefreshViewSettings then reads the XML spec to fill SolveViews
 * and the two view-group collections. After that, the radio button and the user's saved
 * preferences are applied. CheckRadioButtonChecked reacts to the radio buttons by toggling the
 * view list and error text, and passes the selection case to GetCheckedItems, which rebuilds
 * SelSolveViews from the ticked views.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;

namespace GarbeRen.Revit.Views;

public partial class SolveInPlacePartialView : StackPanel
{
    public UIApplication uiapp;

    /// <summary>
    /// Revit document queried for solve views and its active view; RefreshViewSettings and the
    /// constructor's active-view test both depend on it being set.
    /// </summary>
    public Autodesk.Revit.DB.Document doc;

    /// <summary>
    /// Path of the XML spec file; it is read for view groups, passed to the error logger, and used
    /// to find the user whose preview preferences are loaded.
    /// </summary>
    public string lspecfile;

    /// <summary>
    /// Holds the views chosen for the solve; the main constructor leaves it null until a radio
    /// button handler assigns it.
    /// </summary>
    public static readonly DependencyProperty SelSolveViewsProperty = DependencyProperty.Register("SelSolveViews", typeof(ObservableCollection<ViewModel>), typeof(SolveInPlacePartialView));

    public static readonly DependencyProperty SolveViewsProperty = DependencyProperty.Register("SolveViews", typeof(ObservableCollection<ViewModel>), typeof(SolveInPlacePartialView));

    /// <summary>
    /// Kept separate from SolveViewGroups; RefreshViewSettings fills each from its own
    /// GetViewGroups call with identical arguments, so the two are distinct collections.
    /// </summary>
    public static readonly DependencyProperty OriginalSolveViewGroupsProperty = DependencyProperty.Register("OriginalSolveViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(SolveInPlacePartialView));

    public static readonly DependencyProperty SolveViewGroupsProperty = DependencyProperty.Register("SolveViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(SolveInPlacePartialView));

    /// <summary>
    /// The four ThreeD flags match the four radio buttons; the main constructor ends with
    /// ThreeDSelViews and ThreeDAndPlans false and at least one of ThreeD and ThreeDActiveView
    /// true.
    /// </summary>
    public static readonly DependencyProperty ThreeDProperty = DependencyProperty.Register("ThreeD", typeof(bool), typeof(SolveInPlacePartialView));

    public static readonly DependencyProperty ThreeDActiveViewProperty = DependencyProperty.Register("ThreeDActiveView", typeof(bool), typeof(SolveInPlacePartialView));

    public static readonly DependencyProperty ThreeDSelViewsProperty = DependencyProperty.Register("ThreeDSelViews", typeof(bool), typeof(SolveInPlacePartialView));

    public static readonly DependencyProperty ThreeDAndPlansProperty = DependencyProperty.Register("ThreeDAndPlans", typeof(bool), typeof(SolveInPlacePartialView));

    public static readonly DependencyProperty ColorsProperty = DependencyProperty.Register("Brushes", typeof(ObservableCollection<SolidColorBrushModel>), typeof(SolveInPlacePartialView));

    public static readonly DependencyProperty LightColorsProperty = DependencyProperty.Register("LightColors", typeof(List<SolidColorBrushModel>), typeof(SolveInPlacePartialView));

    /// <summary>
    /// Tooltip text for the selected-views option; the main constructor gives it and
    /// ThreeDAnd2DPlans the same message.
    /// </summary>
    public static readonly DependencyProperty ThreeDAndSelToolTipProperty = DependencyProperty.Register("ThreeDAndSelToolTip", typeof(string), typeof(SolveInPlacePartialView));

    public static readonly DependencyProperty ThreeDAnd2DPlansProperty = DependencyProperty.Register("ThreeDAnd2DPlans", typeof(string), typeof(SolveInPlacePartialView));

    public static readonly DependencyProperty IsDisableMultipleViewsPreviewProperty = DependencyProperty.Register("IsDisableMultipleViewsPreview", typeof(bool), typeof(SolveInPlacePartialView));

    public ObservableCollection<ViewModel> SelSolveViews
    {
        get
        {
            return (ObservableCollection<ViewModel>)GetValue(SelSolveViewsProperty);
        }
        set
        {
            SetValue(SelSolveViewsProperty, value);
        }
    }

    public ObservableCollection<ViewModel> SolveViews
    {
        get
        {
            return (ObservableCollection<ViewModel>)GetValue(SolveViewsProperty);
        }
        set
        {
            SetValue(SolveViewsProperty, value);
        }
    }

    public ObservableCollection<ViewGroup> OriginalSolveViewGroups
    {
        get
        {
            return (ObservableCollection<ViewGroup>)GetValue(OriginalSolveViewGroupsProperty);
        }
        set
        {
            SetValue(OriginalSolveViewGroupsProperty, value);
        }
    }

    public ObservableCollection<ViewGroup> SolveViewGroups
    {
        get
        {
            return (ObservableCollection<ViewGroup>)GetValue(SolveViewGroupsProperty);
        }
        set
        {
            SetValue(SolveViewGroupsProperty, value);
        }
    }

    public bool ThreeD
    {
        get
        {
            // Conversions.ToBoolean unboxes the stored value, which is false when the property was
            // never set; the other bool getters work the same way.
            return Conversions.ToBoolean(GetValue(ThreeDProperty));
        }
        set
        {
            SetValue(ThreeDProperty, value);
        }
    }

    public bool ThreeDActiveView
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ThreeDActiveViewProperty));
        }
        set
        {
            SetValue(ThreeDActiveViewProperty, value);
        }
    }

    public bool ThreeDSelViews
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ThreeDSelViewsProperty));
        }
        set
        {
            SetValue(ThreeDSelViewsProperty, value);
        }
    }

    public bool ThreeDAndPlans
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ThreeDAndPlansProperty));
        }
        set
        {
            SetValue(ThreeDAndPlansProperty, value);
        }
    }

    public ObservableCollection<SolidColorBrushModel> Colors
    {
        get
        {
            return (ObservableCollection<SolidColorBrushModel>)GetValue(ColorsProperty);
        }
        set
        {
            SetValue(ColorsProperty, value);
        }
    }

    public List<SolidColorBrushModel> LightColors
    {
        get
        {
            return (List<SolidColorBrushModel>)GetValue(LightColorsProperty);
        }
        set
        {
            SetValue(LightColorsProperty, value);
        }
    }

    public string ThreeDAndSelToolTip
    {
        get
        {
            return Conversions.ToString(GetValue(ThreeDAndSelToolTipProperty));
        }
        set
        {
            SetValue(ThreeDAndSelToolTipProperty, value);
        }
    }

    public string ThreeDAnd2DPlans
    {
        get
        {
            return Conversions.ToString(GetValue(ThreeDAnd2DPlansProperty));
        }
        set
        {
            SetValue(ThreeDAnd2DPlansProperty, value);
        }
    }

    public bool IsDisableMultipleViewsPreview
    {
        get
        {
            return Conversions.ToBoolean(GetValue(IsDisableMultipleViewsPreviewProperty));
        }
        set
        {
            SetValue(IsDisableMultipleViewsPreviewProperty, value);
        }
    }

    /// <summary>
    /// Shared Checked handler for the radio buttons, keeping the view list, SelSolveViews and the
    /// error text in line with the chosen option.
    /// </summary>
    public void CheckRadioButtonChecked(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "SolveInPlacePartialView", "CheckRadioButtonChecked"));
        // Each radio button is tested in turn, with a null IsChecked treated as unchecked; the
        // first checked one in the order 3D, 3D and active view, 3D and selection, 3D and plans
        // decides what happens.
        bool check = true;
        bool? isChecked = rdbtn3D.IsChecked;
        bool? flag;
        if (!isChecked.HasValue)
        {
            flag = default;
        }
        else
        {
            bool check2 = check;
            isChecked = isChecked.GetValueOrDefault();
            flag = new bool?(check2 == isChecked.GetValueOrDefault());
        }
        isChecked = flag;
        if (isChecked.GetValueOrDefault())
        {
            lbViews.Visibility = Visibility.Hidden;
            tbError.Text = "";
        }
        else
        {
            check = true;
            isChecked = rdbtn3DAnd2D.IsChecked;
            bool? flag2;
            if (!isChecked.HasValue)
            {
                flag2 = default;
            }
            else
            {
                bool check3 = check;
                isChecked = isChecked.GetValueOrDefault();
                flag2 = new bool?(check3 == isChecked.GetValueOrDefault());
            }
            isChecked = flag2;
            if (isChecked.GetValueOrDefault())
            {
                lbViews.Visibility = Visibility.Hidden;
                // The main constructor disables this button when the active view is not among the
                // solve views, so the message explains why the option cannot apply.
                if (!rdbtn3DAnd2D.IsEnabled)
                {
                    tbError.Text = "Active view is not a solve view. To solve annotations on this view please add this as a solve view.";
                }
                else
                {
                    tbError.Text = "";
                }
            }
            else
            {
                check = true;
                isChecked = rdbtn3DAndSel.IsChecked;
                bool? flag3;
                if (!isChecked.HasValue)
                {
                    flag3 = default;
                }
                else
                {
                    bool check4 = check;
                    isChecked = isChecked.GetValueOrDefault();
                    flag3 = new bool?(check4 == isChecked.GetValueOrDefault());
                }
                isChecked = flag3;
                if (isChecked.GetValueOrDefault())
                {
                    lbViews.Visibility = Visibility.Visible;
                    // Recomputes SelSolveViews from the ticked views and prompts if none are
                    // ticked.
                    GetCheckedItems(RuntimeHelpers.GetObjectValue(sender), e);
                }
                else
                {
                    check = true;
                    isChecked = rdbtn3DAnd2DPlans.IsChecked;
                    bool? toBeChecked;
                    if (!isChecked.HasValue)
                    {
                        toBeChecked = default;
                    }
                    else
                    {
                        bool check5 = check;
                        isChecked = isChecked.GetValueOrDefault();
                        toBeChecked = new bool?(check5 == isChecked.GetValueOrDefault());
                    }
                    isChecked = toBeChecked;
                    if (isChecked.GetValueOrDefault())
                    {
                        lbViews.Visibility = Visibility.Hidden;
                        // Assigns the same collection instance, so changes to the items of
                        // SolveViews show through SelSolveViews.
                        SelSolveViews = SolveViews;
                        tbError.Text = "";
                    }
                }
            }
        }
    }

    /// <summary>
    /// Reloads solve views and view groups from the spec file and document and ticks the active
    /// view; on a caught failure it logs and returns, leaving properties it had not yet assigned as
    /// they were.
    /// </summary>
    public void RefreshViewSettings()
    {
        Logger.LogDebug(string.Format("{0}.{1}", "SolveInPlacePartialView", "RefreshViewSettings"));
        try
        {
            var xdoc = GarbeRenXml.garbeRenXmlService.GetXdoc(lspecfile);
            SolveViews = new ObservableCollection<ViewModel>(SettingTools.GetSolveViews(doc, true));
            SettingTools.GetSolveElevationViews(doc, true);
            // The groups are built from the list returned with true, before SolveViews is replaced
            // below by the list returned with false.
            OriginalSolveViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xdoc, doc, ViewGroupType.SolveViews, new List<ViewModel>(SolveViews), null, true));
            SolveViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xdoc, doc, ViewGroupType.SolveViews, new List<ViewModel>(SolveViews), null, true));
            SolveViews = new ObservableCollection<ViewModel>(SettingTools.GetSolveViews(doc, false));
            foreach (var view in SolveViews)
            {
                // Compares the raw id value so the view matching Revit's active view starts
                // ticked, making it the default selection that GetCheckedItems picks up.
                if (view.ViewId == doc.ActiveView.Id.Value)
                {
                    view.IsChecked = new bool?(true);
                }
            }
        }
        catch (FileNotFoundException g)
        {
            // FileNotFoundException must come before IOException, its base type, or C# rejects the
            // catch order; every file or XML failure is reported as a read error on the spec path.
            // SetProjectError and ClearProjectError set and then reset the Visual Basic Err state
            // around the handling.
            ProjectData.SetProjectError(g);
            FileNotFoundException ex = g;
            Logger.HandleXmlFileError(lspecfile, "read", ex);
            ProjectData.ClearProjectError();
        }
        catch (System.IO.IOException h)
        {
            ProjectData.SetProjectError(h);
            IOException ex2 = h;
            Logger.HandleXmlFileError(lspecfile, "read", ex2);
            ProjectData.ClearProjectError();
        }
        catch (UnauthorizedAccessException i)
        {
            ProjectData.SetProjectError(i);
            UnauthorizedAccessException ex3 = i;
            Logger.HandleXmlFileError(lspecfile, "read", ex3);
            ProjectData.ClearProjectError();
        }
        catch (System.Xml.XmlException j)
        {
            ProjectData.SetProjectError(j);
            var ex4 = j;
            Logger.HandleXmlFileError(lspecfile, "read", ex4);
            ProjectData.ClearProjectError();
        }
        catch (Exception ex5)
        {
            // Any other failure is logged as a warning and shown in an error dialog rather than
            // thrown on to the caller.
            ProjectData.SetProjectError(ex5);
            Logger.LogWarning($"Unexpected error in {nameof(SolveInPlacePartialView)}.{nameof(RefreshViewSettings)}: {ex5.Message}");
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading view settings");
            ProjectData.ClearProjectError();
        }
    }

    public SolveInPlacePartialView(UIApplication ui, Autodesk.Revit.DB.Document _doc, string _lspecfile)
    {
        // Fields are set before InitializeComponent and RefreshViewSettings because the refresh
        // reads doc and lspecfile.
        uiapp = ui;
        doc = _doc;
        lspecfile = _lspecfile;
        InitializeComponent();
        RefreshViewSettings();
        // RefreshViewSettings swallows errors, so SolveViews can still be null here; an empty
        // collection keeps the Any call and the list binding working.
        SolveViews ??= new ObservableCollection<ViewModel>();
        // If the active view is not a solve view, the active-view option is disabled, and
        // CheckRadioButtonChecked explains this when that option is chosen.
        bool flag = SolveViews.Any((ViewModel v) => v.View.Id == doc.ActiveView.Id);
        if (!flag)
        {
            rdbtn3DAnd2D.IsEnabled = false;
        }
        lbViews.ItemsSource = SolveViews;
        lbViews.Visibility = Visibility.Hidden;
        string user = GarbeRenDefaults.GetLspecfileUser(lspecfile);
        // Checks the radio button of the first true flag among ThreeD, ThreeDActiveView,
        // ThreeDSelViews and ThreeDAndPlans, using the values the flags hold before the user
        // settings below are loaded.
        bool flag2 = true;
        bool flag2_2 = flag2 == ThreeD;
        if (flag2_2)
        {
            rdbtn3D.IsChecked = new bool?(true);
        }
        else
        {
            flag2_2 = flag2 == ThreeDActiveView;
            if (flag2_2)
            {
                rdbtn3DAnd2D.IsChecked = new bool?(true);
            }
            else
            {
                flag2_2 = flag2 == ThreeDSelViews;
                if (flag2_2)
                {
                    rdbtn3DAndSel.IsChecked = new bool?(true);
                }
                else
                {
                    flag2_2 = flag2 == ThreeDAndPlans;
                    if (flag2_2)
                    {
                        rdbtn3DAnd2DPlans.IsChecked = new bool?(true);
                    }
                }
            }
        }
        // Loads the user's saved choice for each preview option from the XML settings.
        ThreeD = GarbeRenXml.GetUserScopeBoxPreview3DOnlySel(user);
        ThreeDActiveView = GarbeRenXml.GetUserScopeBoxPreview3DActiveSel(user);
        ThreeDSelViews = GarbeRenXml.GetUserScopeBoxPreview3DSelectedSel(user);
        ThreeDAndPlans = GarbeRenXml.GetUserScopeBoxPreview3DAllPlansSel(user);
        ThreeDAndSelToolTip = "This option is not available for multiple views.";
        ThreeDAnd2DPlans = "This option is not available for multiple views.";
        IsDisableMultipleViewsPreview = true;
        // The selected-views and all-plans options are forced off here, falling back to 3D only;
        // for example, a saved ThreeDAndPlans of true ends as ThreeD true with the other two
        // false.
        if (ThreeDSelViews || ThreeDAndPlans)
        {
            ThreeDSelViews = false;
            ThreeDAndPlans = false;
            ThreeD = true;
        }
        // When no option is set, 3D only becomes the default.
        if (!ThreeD && !ThreeDActiveView && !ThreeDSelViews && !ThreeDAndPlans)
        {
            ThreeD = true;
            ThreeDActiveView = false;
            ThreeDSelViews = false;
            ThreeDAndPlans = false;
        }
        // By this point ThreeDSelViews is false, so the view list stays hidden.
        if (!ThreeDSelViews)
        {
            lbViews.Visibility = Visibility.Hidden;
        }
        // Cleared so that no selection exists until a radio button handler fills it.
        SelSolveViews = null;
        // Points the XAML bindings at this panel's own dependency properties.
        DataContext = this;
    }

    /// <summary>
    /// Alternate constructor bound to a view model; it does not set doc or lspecfile and does not
    /// call RefreshViewSettings.
    /// </summary>
    public SolveInPlacePartialView(SolveInPlacePartialViewModel viewModel)
    {
        InitializeComponent();
        DataContext = viewModel;
        var check = rdbtn3D.IsChecked;
        // The cast throws InvalidOperationException if rdbtn3D.IsChecked is null after
        // InitializeComponent.
        ThreeD = (bool)check;
    }

    /// <summary>
    /// Copies the solve views whose IsChecked is true, with null counting as unticked, into a new
    /// collection and stores it in SelSolveViews.
    /// </summary>
    private void GetCheckedItems(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "SolveInPlacePartialView", "GetCheckedItems"));
        ObservableCollection<ViewModel> observableCollection = new ObservableCollection<ViewModel>();
        foreach (ViewModel solveView in SolveViews)
        {
            bool? isChecked = solveView.IsChecked;
            if (isChecked.GetValueOrDefault())
            {
                observableCollection.Add(solveView);
            }
        }
        SelSolveViews = observableCollection;
        bool? isChecked2 = rdbtn3DAndSel.IsChecked;
        // The prompt shows only when the selection radio button is checked and no view is ticked;
        // for example, zero ticked views with rdbtn3DAndSel checked gives true, while one ticked
        // view gives false regardless of the button.
        bool? flag = ((isChecked2 != null) ? new bool?(isChecked2.GetValueOrDefault()) : default(bool?));
        bool? isChecked3 = ((observableCollection.Count == 0) ? flag : new bool?(false));
        if (isChecked3.GetValueOrDefault())
        {
            tbError.Text = "Please select a view(s)";
        }
        else
        {
            tbError.Text = "";
        }
    }
}
