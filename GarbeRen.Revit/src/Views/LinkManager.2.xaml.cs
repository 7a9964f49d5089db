/*
 * Runs a WPF window that lists the host document's Revit and CAD links, repaths, reloads and
 * unloads them, and edits which Revit links are hidden in which views. Link visibility is held in
 * two trees. One is grouped link → view group → view and the other view group → view → link. The
 * refresh methods rebuild both from the document, and EvalAllRevitLinksVisibility keeps them in
 * step by name after every checkbox click. The XAML-bound commands branch on the active tcLinks
 * tab and the selected grid rows. They change link types directly or inside Revit transactions,
 * refresh the affected collection and offer a text report of per-link outcomes. Cloud repaths find
 * replacement models through APSTools calls, and GetAPSItemLink picks the match by name.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DataGrid = System.Windows.Controls.DataGrid;

namespace GarbeRen.Revit.Views;

[global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated]
public partial class LinkManager : global::System.Windows.Window, global::System.Windows.Markup.IComponentConnector, global::System.Windows.Markup.IStyleConnector
{
	/// <summary>
	/// Assigned by the code that opens the window; Window_Closed sets it back to null together with
	/// exEvent.
	/// </summary>
	public LinkManagerHandler handler;
	/// <summary>
	/// Has to be assigned before the window closes, because Window_Closed calls Dispose on it
	/// without checking for null.
	/// </summary>
	public ExternalEvent exEvent;
	/// <summary>
	/// Host document used by every refresh, collector, transaction and cloud-path conversion in
	/// this window; set once in the constructor.
	/// </summary>
	private Document doc;
	/// <summary>
	/// Read only when OnEditLinkedProject hands the selected link over to an edit session.
	/// </summary>
	private readonly global::Autodesk.Revit.UI.UIApplication uiApp;
	private string hubName;
	/// <summary>
	/// Marker searched for with LastIndexOf to cut a mapped workspace path back to its ACC Docs
	/// root; the escaped backslash makes the value end in one backslash, so appending it yields a
	/// folder path.
	/// </summary>
	private const string ACCDocsName = "ACCDocs\\";
	private string tmp;

	/// <summary>
	/// Element references that Connect fills in from the loaded XAML; code reaches them through the
	/// tcLinks, dgRevitLinks, ImageColumn, dgCADLinks and tcLinkVisibility properties further down.
	/// </summary>
	[global::System.Diagnostics.DebuggerBrowsable(global::System.Diagnostics.DebuggerBrowsableState.Never)]
    [global::System.Runtime.CompilerServices.AccessedThroughProperty("tcLinks")]
    private global::System.Windows.Controls.TabControl _tcLinks;

	[global::System.Diagnostics.DebuggerBrowsable(global::System.Diagnostics.DebuggerBrowsableState.Never)]
    [global::System.Runtime.CompilerServices.AccessedThroughProperty("dgRevitLinks")]
    private global::System.Windows.Controls.DataGrid _dgRevitLinks;

	[global::System.Diagnostics.DebuggerBrowsable(global::System.Diagnostics.DebuggerBrowsableState.Never)]
    [global::System.Runtime.CompilerServices.AccessedThroughProperty("ImageColumn")]
    private global::System.Windows.Controls.DataGridTemplateColumn _ImageColumn;

	[global::System.Diagnostics.DebuggerBrowsable(global::System.Diagnostics.DebuggerBrowsableState.Never)]
    [global::System.Runtime.CompilerServices.AccessedThroughProperty("dgCADLinks")]
    private global::System.Windows.Controls.DataGrid _dgCADLinks;

	[global::System.Diagnostics.DebuggerBrowsable(global::System.Diagnostics.DebuggerBrowsableState.Never)]
    [global::System.Runtime.CompilerServices.AccessedThroughProperty("tcLinkVisibility")]
    private global::System.Windows.Controls.TabControl _tcLinkVisibility;

	/// <summary>
	/// Set by InitializeComponent, and by the default case of Connect, so the XAML is loaded only
	/// once.
	/// </summary>
	private bool _contentLoaded;

	/// <summary>
	/// The dependency properties below are the binding targets for the window's XAML, and
	/// DataContext is set to the window itself. Bindings read and write these values through
	/// GetValue and SetValue directly, so logic placed in a CLR wrapper only runs when code calls
	/// the wrapper.
	/// </summary>
	public static readonly DependencyProperty RevitLinksProperty = global::System.Windows.DependencyProperty.Register("RevitLinks", typeof(ObservableCollection<RevitLinkModel>), typeof(LinkManager));

	/// <summary>
	/// Rows of the CAD link grid; RefreshCADLinks replaces the whole collection, not individual
	/// items.
	/// </summary>
	public static readonly DependencyProperty CADLinksProperty = global::System.Windows.DependencyProperty.Register("CADLinks", typeof(ObservableCollection<CADLinkModel>), typeof(LinkManager));

	/// <summary>
	/// Root of the by-link visibility tree, sorted by link type name; each link holds its own
	/// copies of the view groups and views in which it can be hidden.
	/// </summary>
	public static readonly DependencyProperty RevitLinksVisibilityByLinkProperty = global::System.Windows.DependencyProperty.Register("RevitLinksVisibilityByLink", typeof(ObservableCollection<RevitLinkModel>), typeof(LinkManager));

	/// <summary>
	/// Root of the by-view visibility tree; each view holds its own RevitLinkModel copies, one per
	/// link that can be hidden in that view.
	/// </summary>
	public static readonly DependencyProperty RevitLinksVisibilityByViewProperty = global::System.Windows.DependencyProperty.Register("RevitLinksVisibilityByView", typeof(ObservableCollection<ViewGroup>), typeof(LinkManager));

	/// <summary>
	/// Assigned by UnloadLinksCommand_CanExecute from the active tab. Its setter picks the wording
	/// of the two local tooltips.
	/// </summary>
	public static readonly DependencyProperty IsRevitSelectedProperty = global::System.Windows.DependencyProperty.Register("IsRevitSelected", typeof(bool), typeof(LinkManager));

	/// <summary>
	/// The constructor sets this to Visible for cloud documents and to Hidden otherwise.
	/// </summary>
	public static readonly DependencyProperty CloudVisibilityProperty = global::System.Windows.DependencyProperty.Register("CloudVisibility", typeof(Visibility), typeof(LinkManager));

	public static readonly DependencyProperty APSHubsProperty = global::System.Windows.DependencyProperty.Register("APSHubs", typeof(List<APSHub>), typeof(LinkManager));

	/// <summary>
	/// Filled from APSTools.GetAuthenticationButtonLabel by PrivateSetAuthenticationButtonLabel and
	/// PrivateSetSetUserInformation.
	/// </summary>
	public static readonly DependencyProperty AuthenticationButtonLabelProperty = global::System.Windows.DependencyProperty.Register("AuthenticationButtonLabel", typeof(string), typeof(LinkManager));

	public static readonly DependencyProperty APSUserInformationProperty = global::System.Windows.DependencyProperty.Register("APSUserInformation", typeof(string), typeof(LinkManager));

	/// <summary>
	/// Toggled by the checkbox wired in Connect case 3. While true, GetAPSItemLink picks the
	/// greatest-version name match, and ReloadLinksCommand_Execute tries a cloud reload before
	/// falling back to a plain one.
	/// </summary>
	public static readonly DependencyProperty LatestLSVProperty = global::System.Windows.DependencyProperty.Register("LatestLSV", typeof(bool), typeof(FindAndReplaceRevit));

	/// <summary>
	/// Both tooltip texts are written only by the IsRevitSelected setter.
	/// </summary>
	public static readonly DependencyProperty LocalFindReplaceTooltipProperty = global::System.Windows.DependencyProperty.Register("LocalFindReplaceTooltip", typeof(string), typeof(LinkManager));

	public static readonly DependencyProperty LocalPickNewFolderTooltipProperty = global::System.Windows.DependencyProperty.Register("LocalPickNewFolderTooltip", typeof(string), typeof(LinkManager));

	/// <summary>
	/// Rows of the Revit link grid; RefreshRevitLinks assigns a new collection after every
	/// operation that changes links.
	/// </summary>
	public ObservableCollection<RevitLinkModel> RevitLinks
	{
		get
		{
			return (ObservableCollection<RevitLinkModel>)GetValue(RevitLinksProperty);
		}

		set
		{
			SetValue(RevitLinksProperty, value);
		}
	}

	public ObservableCollection<CADLinkModel> CADLinks
	{
		get
		{
			return (ObservableCollection<CADLinkModel>)GetValue(CADLinksProperty);
		}

		set
		{
			SetValue(CADLinksProperty, value);
		}
	}

	public ObservableCollection<RevitLinkModel> RevitLinksVisibilityByLink
	{
		get
		{
			return (ObservableCollection<RevitLinkModel>)GetValue(RevitLinksVisibilityByLinkProperty);
		}

		set
		{
			SetValue(RevitLinksVisibilityByLinkProperty, value);
		}
	}

	public ObservableCollection<ViewGroup> RevitLinksVisibilityByView
	{
		get
		{
			return (ObservableCollection<ViewGroup>)GetValue(RevitLinksVisibilityByViewProperty);
		}

		set
		{
			SetValue(RevitLinksVisibilityByViewProperty, value);
		}
	}

	public bool IsRevitSelected
	{
		get
		{
			return Conversions.ToBoolean(GetValue(IsRevitSelectedProperty));
		}

		// The tooltip switch below runs only when this setter is called from code, such as from
		// UnloadLinksCommand_CanExecute. A binding that writes IsRevitSelected goes straight to
		// SetValue and leaves the tooltips as they were.
		set
		{
			SetValue(IsRevitSelectedProperty, value);
			// UnloadLinksCommand_CanExecute passes true when the CAD tab (index 1) is active, so
			// the CAD wording about cloud-hosted support appears there. Index 0 passes false,
			// which shows the text that rules out cloud path links.
			if (value)
			{
				LocalFindReplaceTooltip = "Find and replace portions of selected link paths. Supported for cloud-hosted CAD links only when the active document is a cloud model and the workspace is mapped to ACC Docs via Autodesk Desktop Connector.";

				LocalPickNewFolderTooltip = "Pick a new folder to locate selected links. Supported for cloud-hosted CAD links only when the active document is a cloud model and the workspace is mapped to ACC Docs via Autodesk Desktop Connector.";
			}
			else
			{
				LocalFindReplaceTooltip = "Find and Replace any portion of selected link paths. Not available for cloud path links.";

				LocalPickNewFolderTooltip = "Pick a new folder to locate selected links. Not available for cloud project path links.";
			}
		}
	}

	public Visibility CloudVisibility
	{
		get
		{
			return (Visibility)(-(Conversions.ToBoolean(GetValue(CloudVisibilityProperty)) ? 1 : 0));
		}

		set
		{
			SetValue(CloudVisibilityProperty, value);
		}

	}

	public List<APSHub> APSHubs
	{
		get
		{
			return (List<APSHub>)GetValue(APSHubsProperty);
		}

		set
		{
			SetValue(APSHubsProperty, value);
		}
	}

	public string AuthenticationButtonLabel
	{
		get
		{
			return Conversions.ToString(GetValue(AuthenticationButtonLabelProperty));
		}

		set
		{
			SetValue(AuthenticationButtonLabelProperty, value);
		}
	}

	public string APSUserInformation
	{
		get
		{
			return Conversions.ToString(GetValue(APSUserInformationProperty));
		}

		set
		{
			SetValue(APSUserInformationProperty, value);
		}
	}

	public bool LatestLSV
	{
		get
		{
			return Conversions.ToBoolean(GetValue(LatestLSVProperty));
		}

		set
		{
			SetValue(LatestLSVProperty, value);
		}
	}

	public string LocalFindReplaceTooltip
	{
		get
		{
			return Conversions.ToString(GetValue(LocalFindReplaceTooltipProperty));
		}

		set
		{
			SetValue(LocalFindReplaceTooltipProperty, value);
		}
	}

	public string LocalPickNewFolderTooltip
	{
		get
		{
			return Conversions.ToString(GetValue(LocalPickNewFolderTooltipProperty));
		}

		set
		{
			SetValue(LocalPickNewFolderTooltipProperty, value);
		}
	}

	/// <summary>
	/// Flips LatestLSV and returns the new value without reading the checkbox. It therefore matches
	/// the checkbox only while each Checked and Unchecked event reaches it in turn. Starting from
	/// false, the first Checked sets it to true and the following Unchecked sets it back to false.
	/// </summary>
	public bool GetLSVStatus()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(GetLSVStatus)}");

		if (!LatestLSV)
		{
			LatestLSV = true;
			return true;
		}
		else
		{
			LatestLSV = false;
			return false;
		}
	}

	public void SetAuthenticationButtonLabel()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(SetAuthenticationButtonLabel)}");

		PrivateSetAuthenticationButtonLabel();
	}

	/// <summary>
	/// The label text is decided entirely by APSTools from its own sign-in state; this window only
	/// copies it into the bound property.
	/// </summary>
	private void PrivateSetAuthenticationButtonLabel()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(PrivateSetAuthenticationButtonLabel)}");

		AuthenticationButtonLabel = APSTools.GetAuthenticationButtonLabel();
	}

	public void SetUserInformation()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(SetUserInformation)}");
		PrivateSetSetUserInformation();
	}

	private void PrivateSetSetUserInformation()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(PrivateSetSetUserInformation)}");

		AuthenticationButtonLabel = APSTools.GetAuthenticationButtonLabel();
	}

	/// <summary>
	/// Handles a link-level checkbox in the by-link tree. It pushes the link's new state down to
	/// every view group and view under that link. EvalAllRevitLinksVisibility then mirrors the
	/// change into the by-view tree and recomputes the parent states.
	/// </summary>
	private void RevitLinkByLink_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(RevitLinkByLink_Click)}");

        // The sender is a templated checkbox wired through the style connector (id 14), so its
        // DataContext is the RevitLinkModel of that row, and the toggled value is read back from
        // the model.
        CheckBox parent = (CheckBox)sender;
        RevitLinkModel rlm = (RevitLinkModel)parent.DataContext;

        foreach (var vg in rlm.ViewGroups)
        {
            vg.IsChecked = rlm.IsChecked;

            foreach (var vm in vg.Views)
                vm.IsChecked = rlm.IsChecked;
        }

        EvalAllRevitLinksVisibility();
    }

/// <summary>
/// Handles a group checkbox under one link in the by-link tree. It copies the group state onto that
/// group's views only; the other links' copies of the same group are not touched here.
/// </summary>
private void ViewGroupByLink_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ViewGroupByLink_Click)}");

        CheckBox parent = (CheckBox)sender;
        ViewGroup vg = (ViewGroup)parent.DataContext;

        foreach (ViewModel vm in vg.Views)
            vm.IsChecked = vg.IsChecked;

        EvalAllRevitLinksVisibility();
    }

    /// <summary>
    /// A view checkbox is a leaf in the by-link tree, so nothing needs to be pushed down; only the
    /// cross-tree sync and the parent roll-up are required.
    /// </summary>
    private void ViewByLink_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ViewByLink_Click)}");

        EvalAllRevitLinksVisibility();
    }

    /// <summary>
    /// Handles a group checkbox in the by-view tree. The group state goes to each of its views and
    /// to every link under those views. The nullable group value is cast to bool for the link
    /// models.
    /// </summary>
    private void ViewGroupByView_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ViewGroupByView_Click)}");

        CheckBox parent = (CheckBox)sender;
        ViewGroup vg = (ViewGroup)parent.DataContext;

        foreach (var vm in vg.Views)
        {
            vm.IsChecked = vg.IsChecked;

            foreach (var rlm in vm.RevitLinks)
                rlm.IsChecked = (bool)vg.IsChecked;
        }

        EvalAllRevitLinksVisibility();
    }

    /// <summary>
    /// Copies a view checkbox in the by-view tree onto every link listed under that view before
    /// re-evaluating.
    /// </summary>
    private void ViewByView_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ViewByView_Click)}");

        CheckBox parent = (CheckBox)sender;
        ViewModel vm = (ViewModel)parent.DataContext;

        foreach (var rlm in vm.RevitLinks)
            rlm.IsChecked = (bool)vm.IsChecked;

        EvalAllRevitLinksVisibility();
    }

    /// <summary>
    /// A link checkbox is the leaf of the by-view tree, so only re-evaluation is needed.
    /// </summary>
    private void RevitLinkByView_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(RevitLinkByView_Click)}");

        EvalAllRevitLinksVisibility();
    }

/// <summary>
/// Copies view states from the by-link tree into the by-view tree. For each link, group and view it
/// finds the by-view group with the same name, the view with the same name in it, and the link with
/// the same type name under that view. All names are compared case-insensitively, and the link copy
/// gets the view's IsChecked. Both trees keep only link/view pairs where CanBeHidden is true, so
/// each pair normally has exactly one counterpart.
/// </summary>
private void UpdateVisibilityByView()
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(UpdateVisibilityByView)}");

        foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
            foreach (ViewGroup vg in rlm.ViewGroups)
                foreach (ViewModel vm in vg.Views)
                    foreach (ViewGroup vg1 in RevitLinksVisibilityByView)
                        if (string.CompareOrdinal(vg1.Name.ToLower(), vg.Name.ToLower()) == 0)
                            foreach (ViewModel vm1 in vg1.Views)
                                if (string.CompareOrdinal(vm1.View.Name.ToLower(), vm.View.Name.ToLower()) == 0)
                                    foreach (RevitLinkModel rlm1 in vm1.RevitLinks)
                                        if (string.CompareOrdinal(rlm1.RevitLinkType.Name.ToLower(), rlm.RevitLinkType.Name.ToLower()) == 0)
                                            rlm1.IsChecked = (bool)vm.IsChecked;
    }

    /// <summary>
    /// Does the reverse of UpdateVisibilityByView. Each link state in the by-view tree is copied
    /// onto the view with the same name, inside the group with the same name, under the link with
    /// the same type name in the by-link tree. Names are matched case-insensitively.
    /// </summary>
    private void UpdateVisibilityByLink()
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(UpdateVisibilityByLink)}");

        foreach (ViewGroup vg in RevitLinksVisibilityByView)
            foreach (ViewModel vm in vg.Views)
                foreach (RevitLinkModel rlm in vm.RevitLinks)
                    foreach (RevitLinkModel rlm1 in RevitLinksVisibilityByLink)
                        if (string.CompareOrdinal(rlm1.RevitLinkType.Name.ToLower(), rlm.RevitLinkType.Name.ToLower()) == 0)
                            foreach (ViewGroup vg1 in rlm1.ViewGroups)
                                if (string.CompareOrdinal(vg1.Name.ToLower(), vg.Name.ToLower()) == 0)
                                    foreach (ViewModel vm1 in vg1.Views)
                                        if (string.CompareOrdinal(vm1.View.Name.ToLower(), vm.View.Name.ToLower()) == 0)
                                            vm1.IsChecked = rlm.IsChecked;
    }

    /// <summary>
    /// Keeps the two trees consistent after any edit. The active tab decides which tree is the
    /// source, and its values are copied into the other tree. Then both trees have their parent
    /// checkboxes recomputed bottom-up. Calling it outside these handlers is harmless, because it
    /// only reads and rewrites checkbox state.
    /// </summary>
    private void EvalAllRevitLinksVisibility()
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(EvalAllRevitLinksVisibility)}");

        // Index 0 is the by-link tab, so its values go to the by-view tree; index 1 is the by-view
        // tab and copies the other way. Any other index skips the sync and runs only the roll-up.
        if (tcLinkVisibility.SelectedIndex == 0)
            UpdateVisibilityByView();
        else if (tcLinkVisibility.SelectedIndex == 1)
            UpdateVisibilityByLink();

        // By Link
        foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
        {
            // bAll ends true only when every group of this link is fully checked. Example: group A
            // has views 1 and 2 checked, and group B has view 3 unchecked. Then A is checked, B is
            // unchecked, and the link is unchecked.
            bool bAll = true;

            foreach (ViewGroup vg in rlm.ViewGroups)
            {
                bool bAll1 = true;

                foreach (ViewModel vm in vg.Views)
                {
                    // The first unchecked view settles the group as unchecked, so the scan stops
                    // early.
                    if (vm.IsChecked == false)
                    {
                        bAll1 = false;
                        break;
                    }
                }

                if (bAll1)
                    vg.IsChecked = true;
                else
                {
                    bAll = false;
                    vg.IsChecked = false;
                }
            }

            if (bAll)
                rlm.IsChecked = true;
            else
            {
                rlm.IsChecked = false;
            }
        }

        // By View
        foreach (ViewGroup vg in RevitLinksVisibilityByView)
        {
            // Same roll-up for the by-view tree, one level shifted: a view is checked when all of
            // its links are, and a group when all of its views are. A view with no hideable links
            // keeps bAll1 true and therefore shows as checked.
            bool bAll = true;

            foreach (ViewModel vm in vg.Views)
            {
                bool bAll1 = true;

                foreach (RevitLinkModel rlm in vm.RevitLinks)
                {
                    if (rlm.IsChecked == false)
                    {
                        bAll1 = false;
                        break;
                    }
                }

                if (bAll1)
                    vm.IsChecked = true;
                else
                {
                    bAll = false;
                    vm.IsChecked = false;
                }
            }

            if (bAll)
                vg.IsChecked = true;
            else
            {
                vg.IsChecked = false;
            }
        }
    }

    private void CheckAllVisibility_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(CheckAllVisibility_Click)}");

        CheckAllVisibility(true);
    }

    private void UncheckAllVisibility_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(UncheckAllVisibility_Click)}");

        CheckAllVisibility(false);
    }

    /// <summary>
    /// Sets every checkbox at every level in both trees to the same value. Because parents and
    /// children already agree, no sync or roll-up is run afterwards.
    /// </summary>
    private void CheckAllVisibility(bool chk)
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(CheckAllVisibility)}");

        foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
        {
            rlm.IsChecked = chk;

            foreach (ViewGroup vg in rlm.ViewGroups)
            {
                vg.IsChecked = chk;

                foreach (ViewModel vm in vg.Views)
                    vm.IsChecked = chk;
            }
        }

        foreach (ViewGroup vg in RevitLinksVisibilityByView)
        {
            vg.IsChecked = chk;

            foreach (ViewModel vm in vg.Views)
            {
                vm.IsChecked = chk;

                foreach (RevitLinkModel rlm in vm.RevitLinks)
                    rlm.IsChecked = chk;
            }
        }
    }

    /// <summary>
    /// Sets view checkboxes in the by-link tree from option set codes. A view with no code is
    /// unchecked when the link has a code, and otherwise left alone. When the view's code equals
    /// the link's code ignoring case, the view is checked only if it contains no ImportInstance
    /// elements. Every other view is unchecked. Nothing is written to the document until a save.
    /// </summary>
    private void HideAndShowByOptionSet_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(HideAndShowByOptionSet_Click)}");

        foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
        {
            foreach (ViewGroup vg in rlm.ViewGroups)
            {
                foreach (ViewModel vm in vg.Views)
                {
                    // Views without a stored option set code fall here; the existing check on the
                    // link's code decides whether the view is unchecked or left as is.
                    if ((bool)string.IsNullOrEmpty(vm.OptSetCode))
                    {
                        // rlm.OptionSet.Code is read without a null check on OptionSet; the
                        // case-insensitive compare below treats a missing link code as no match.
                        if ((bool)!string.IsNullOrEmpty(rlm.OptionSet.Code))
                            vm.IsChecked = false;
                    }
                    else if (string.CompareOrdinal(vm.OptSetCode.ToLower(), rlm.OptionSet?.Code?.ToLower()) == 0)
                    {
                        // The collector is limited to the elements in this view, so only import
                        // instances present there count.
                        FilteredElementCollector collector = new FilteredElementCollector(doc, vm.View.Id);
                        collector.OfClass(typeof(ImportInstance));

                        // Example: view code "OS1" and link code "os1" match. If the view holds
                        // one or more import instances the link is hidden; if it holds none the
                        // link is shown.
                        if ((bool)(collector.Count() < 1))
                            vm.IsChecked = true;
                        else
                        {
                            vm.IsChecked = false;
                        }
                    }
                    else
                    {
                        // The codes differ, so the link is hidden in this view.
                        vm.IsChecked = false;
                    }
                }
            }
        }

        // The by-view tree is updated whatever tab is active. If tab 1 is active,
        // EvalAllRevitLinksVisibility then copies the by-view tree back into the by-link tree, and
        // after this call the two hold the same values.
        UpdateVisibilityByView();
        EvalAllRevitLinksVisibility();
    }

    /// <summary>
    /// Rebuilds both trees from the document's current hidden states, which discards any checkbox
    /// edits that were not saved.
    /// </summary>
    private void ResetLinkVisibility_Click(object sender, RoutedEventArgs e)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ResetLinkVisibility_Click)}");

		RefreshAllVisibility();
	}

	private void SaveLinkVisibility_Click(object sender, RoutedEventArgs e)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(SaveLinkVisibility_Click)}");

		SaveLinkVisibility();
		// Shown only after SaveLinkVisibility returns; an exception from the save propagates past
		// it.
		MessageBox.Show("Revit Link Visiblity changes saved.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Asterisk);
	}

	private void SaveAndCloseLinkVisibility_Click(object sender, RoutedEventArgs e)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(SaveAndCloseLinkVisibility_Click)}");

		// The window closes only after the visibility changes have been committed.
		SaveLinkVisibility();
		Close();
	}

	/// <summary>
	/// Writes the active tab's tree to the document inside one transaction. A link type is hidden
	/// or unhidden in a view only when its current state differs from the checkbox, so views that
	/// did not change get no edits. Views where CanBeHidden is false are skipped.
	/// </summary>
	private void SaveLinkVisibility()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(SaveLinkVisibility)}");

		// If anything throws before Commit, disposing the started transaction rolls back all hide
		// and unhide calls made in this pass.
		using (Transaction tran = new Transaction(doc, "Save Revit Link Visiblity"))
		{
			tran.Start();

			// Index 0 writes from the by-link tree and index 1 from the by-view tree. Any other
			// index commits an empty transaction.
			if (tcLinkVisibility.SelectedIndex == 0)
			{
				foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
					foreach (ViewGroup vg in rlm.ViewGroups)
						foreach (ViewModel vm in vg.Views)
							if ((bool)rlm.RevitLinkType.CanBeHidden(vm.View))
								if (vm.IsChecked == true)
								{
									// A checked view means the link is shown, so its type is
									// unhidden only when it is currently hidden.
									if ((bool)rlm.RevitLinkType.IsHidden(vm.View))
									{
										// HideElements and UnhideElements take a collection, so
										// the single link type id is wrapped in a one-item list.
										List<ElementId> TempList = new List<ElementId>();
										TempList.Add(rlm.RevitLinkType.Id);
										vm.View.UnhideElements(TempList);
									}
								}
								else
								{
									if (!(bool)rlm.RevitLinkType.IsHidden(vm.View))
									{
										List<ElementId> TempList = new List<ElementId>();
										TempList.Add(rlm.RevitLinkType.Id);
										vm.View.HideElements(TempList);
									}
								}
			}
			else if (tcLinkVisibility.SelectedIndex == 1)
			{
				// Same rule driven from the by-view tree, where each view lists its own link
				// copies.
				foreach (ViewGroup vg in RevitLinksVisibilityByView)
					foreach (ViewModel vm in vg.Views)
						foreach (RevitLinkModel rlm in vm.RevitLinks)
							if ((bool)rlm.RevitLinkType.CanBeHidden(vm.View))
								if ((bool)rlm.IsChecked)
								{
									if ((bool)rlm.RevitLinkType.IsHidden(vm.View))
									{
										List<ElementId> TempList = new List<ElementId>();
										TempList.Add(rlm.RevitLinkType.Id);
										vm.View.UnhideElements(TempList);
									}
								}
								else
								{
									if (!(bool)rlm.RevitLinkType.IsHidden(vm.View))
									{
										List<ElementId> TempList = new List<ElementId>();
										TempList.Add(rlm.RevitLinkType.Id);
										vm.View.HideElements(TempList);
									}
								}
			}

			// All changes from this pass are committed together.
			tran.Commit();
		}
	}

	private void ExpandAllVisibilityByLinks_Click(object sender, RoutedEventArgs e)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ExpandAllVisibilityByLinks_Click)}");

		ExpandAllVisibilityByLinks(true);
	}

	private void CollapseAllVisibilityByLinks_Click(object sender, RoutedEventArgs e)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(CollapseAllVisibilityByLinks_Click)}");

		ExpandAllVisibilityByLinks(false);
	}

	/// <summary>
	/// Only links and groups have expanders in the by-link tree; the views are leaves.
	/// </summary>
	private void ExpandAllVisibilityByLinks(bool exp)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ExpandAllVisibilityByLinks)}");

		foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
		{
			rlm.IsExpanded = exp;

			foreach (ViewGroup vg in rlm.ViewGroups)
				vg.IsExpanded = exp;
		}
	}

	private void ExpandAllVisibilityByViews_Click(object sender, RoutedEventArgs e)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ExpandAllVisibilityByViews_Click)}");

		ExpandAllVisibilityByViews(true);
	}

	private void CollapseAllVisibilityByViews_Click(object sender, RoutedEventArgs e)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(CollapseAllVisibilityByViews_Click)}");

		ExpandAllVisibilityByViews(false);
	}

	/// <summary>
	/// In the by-view tree the groups and views have expanders, and the links are leaves.
	/// </summary>
	private void ExpandAllVisibilityByViews(bool exp)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ExpandAllVisibilityByViews)}");

		foreach (ViewGroup vg in RevitLinksVisibilityByView)
		{
			vg.IsExpanded = exp;

			foreach (ViewModel vm in vg.Views)
				vm.IsExpanded = exp;
		}
	}

	/// <summary>
	/// Reloads both grids from the document; the visibility trees are rebuilt separately by
	/// RefreshAllVisibility.
	/// </summary>
	public void RefreshAllPaths()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(RefreshAllPaths)}");

		RefreshCADLinks();
		RefreshRevitLinks();
	}

	/// <summary>
	/// Replaces the Revit grid rows with a new collection from ProjectTools.GetRevitLinks, so the
	/// grid shows the link state left by the last operation.
	/// </summary>
	private void RefreshRevitLinks()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(RefreshRevitLinks)}");

		RevitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(doc, null));
	}

	/// <summary>
	/// Each tree is built from the document on its own, and the call that follows only recomputes
	/// the parent checkboxes. It runs after both builds because the sync step inside it reads both
	/// trees.
	/// </summary>
	public void RefreshAllVisibility()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(RefreshAllVisibility)}");

		RefreshLinksVisibilityByLink();
		RefreshLinksVisibilityByView();

		EvalAllRevitLinksVisibility();
	}

	/// <summary>
	/// Builds the by-link tree. First it gathers every eligible view into groups merged by name
	/// ignoring case, with views sorted by name inside each group. Then it gives every link its own
	/// copies of those groups. A copy holds only the views where that link type can be hidden, and
	/// each view is checked when the link is currently visible there.
	/// </summary>
	private void RefreshLinksVisibilityByLink()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(RefreshLinksVisibilityByLink)}");

		// Schema of the extensible storage entity that holds a view's option set code.
		var schema = SchemaProvider.MasterSetDataSchema();
		var rlmList = ProjectTools.GetRevitLinks(doc, null);
		// Links are sorted by type name with the default string ordering.
		var rlmListOrdered = rlmList.OrderBy(rlmTmp => rlmTmp.RevitLinkType.Name);

		RevitLinksVisibilityByLink = new ObservableCollection<RevitLinkModel>(rlmListOrdered);

		FilteredElementCollector collector = new FilteredElementCollector(doc);
		// WhereElementIsNotElementType limits the collector to view instances.
		List<Element> views = collector.OfClass(typeof(View)).WhereElementIsNotElementType().ToList();
		List<ViewGroup> vgList = new List<ViewGroup>();
		ViewGroup vg;

		foreach (View view in views)
		{
			// Templates are skipped, along with schedules, reports, browsers, drafting views,
			// legends, internal views and panel schedules. Every other view type is offered.
			if (!view.IsTemplate
				&& view.ViewType != ViewType.ColumnSchedule
				&& view.ViewType != ViewType.CostReport
				&& view.ViewType != ViewType.ProjectBrowser
				&& view.ViewType != ViewType.DraftingView
				&& view.ViewType != ViewType.Internal
				&& view.ViewType != ViewType.SystemBrowser
				&& view.ViewType != ViewType.LoadsReport
				&& view.ViewType != ViewType.PanelSchedule
				&& view.ViewType != ViewType.PresureLossReport
				&& view.ViewType != ViewType.Legend
				&& view.ViewType != ViewType.Schedule)
			{
				// Views whose derived group name is empty are not listed at all.
				vg = new ViewGroup(view);

				if (string.IsNullOrEmpty(vg.Name))
					continue;

				// Groups are merged ignoring case, and the first group seen keeps its name. A view
				// whose group already exists is added to that existing instance.
				IEnumerable<ViewGroup> names = from vgTmp in vgList
											   where string.CompareOrdinal(vgTmp.Name.ToLower(), vg.Name.ToLower()) == 0
											   select vgTmp;

				if (names.Count() < 1)
					vgList.Add(vg);
				else
				{
					vg = names.ElementAtOrDefault(0);
				}

				ViewModel vm = new ViewModel(view);

				// The option set code is read only when the view carries a valid entity of this
				// schema; other views keep the OptSetCode their ViewModel starts with.
				var elemDao = ElementDaoFactory.Create(view);
				var entity = elemDao.GetEntity(schema);

				if ((bool)entity.IsValid())
					vm.OptSetCode = entity.Get<string>(nameof(OptionSetDetails.OptionSetCode));

				vg.Views.Add(vm);
			}
		}

		// Each group's view list is replaced by a sorted copy before the per-link copies are
		// taken, so every link sees its views in name order.
		foreach (ViewGroup vgTmp in vgList)
			vgTmp.Views = new ObservableCollection<ViewModel>(vgTmp.Views.OrderBy(vmTmp => vmTmp.View.Name).ToList());

		// Each link gets new ViewGroup and ViewModel objects, so ticking a view under one link
		// never ticks the same view under another link.
		foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
		{
			List<ViewGroup> vgListRtn = new List<ViewGroup>();

			foreach (ViewGroup vgTmp in vgList)
			{
				ViewGroup vgTmp1 = new ViewGroup(vgTmp.Name);
				vgTmp1.IsExpanded = false;

				foreach (ViewModel vmTmp in vgTmp.Views)
				{
					ViewModel vmTmp1 = new ViewModel(vmTmp.View);
					vmTmp1.OptSetCode = vmTmp.OptSetCode;

					// Only views where CanBeHidden is true are added for this link. A view is
					// checked when the link is not hidden there; otherwise it keeps the
					// ViewModel's initial state.
					if ((bool)rlm.RevitLinkType.CanBeHidden(vmTmp1.View))
					{
						if ((bool)!rlm.RevitLinkType.IsHidden(vmTmp1.View))
							vmTmp1.IsChecked = true;

						vgTmp1.Views.Add(vmTmp1);
					}
				}

				// Groups left with no hideable views for this link are dropped, so a link shows
				// only groups it can affect.
				if (vgTmp1.Views.Count > 0)
					vgListRtn.Add(vgTmp1);
			}

			rlm.ViewGroups = new ObservableCollection<ViewGroup>(vgListRtn);
		}
	}

	/// <summary>
	/// Builds the by-view tree with the same view filter and grouping as the by-link build. Under
	/// each view it places a new RevitLinkModel for every link that can be hidden there, checked
	/// when that link is currently visible. It works from its own GetRevitLinks call and copies, so
	/// the two trees share no objects.
	/// </summary>
	private void RefreshLinksVisibilityByView()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(RefreshLinksVisibilityByView)}");

		var schema = SchemaProvider.MasterSetDataSchema();
		var rlmList = ProjectTools.GetRevitLinks(doc, null);
		var rlmListOrdered = rlmList.OrderBy(rlmTmp => rlmTmp.RevitLinkType.Name);
		var listReturn = rlmListOrdered.ToList();

		FilteredElementCollector collector = new FilteredElementCollector(doc);
		List<Element> views = collector.OfClass(typeof(View)).WhereElementIsNotElementType().ToList();
		List<ViewGroup> vgList = new List<ViewGroup>();
		ViewGroup vg;

		foreach (View view in views)
		{
			if (!view.IsTemplate
				&& view.ViewType != ViewType.ColumnSchedule
				&& view.ViewType != ViewType.CostReport
				&& view.ViewType != ViewType.ProjectBrowser
				&& view.ViewType != ViewType.DraftingView
				&& view.ViewType != ViewType.Internal
				&& view.ViewType != ViewType.SystemBrowser
				&& view.ViewType != ViewType.LoadsReport
				&& view.ViewType != ViewType.PanelSchedule
				&& view.ViewType != ViewType.PresureLossReport
				&& view.ViewType != ViewType.Legend
				&& view.ViewType != ViewType.Schedule)
			{
				vg = new ViewGroup(view);
				// Groups in this tree start collapsed.
				vg.IsExpanded = false;

				if (string.IsNullOrEmpty(vg.Name))
					continue;

				IEnumerable<ViewGroup> names = from vgTmp in vgList
											   where string.CompareOrdinal(vgTmp.Name.ToLower(), vg.Name.ToLower()) == 0
											   select vgTmp;

				if (names.Count() < 1)
					vgList.Add(vg);
				else
				{
					vg = names.ElementAtOrDefault(0);
				}

				ViewModel vm = new ViewModel(view);

				var elemDao = ElementDaoFactory.Create(view);
				var entity = elemDao.GetEntity(schema);

				if ((bool)entity.IsValid())
					vm.OptSetCode = entity.Get<string>(nameof(OptionSetDetails.OptionSetCode));

				// listReturn is sorted by link type name, so every view lists its links in the
				// same order.
				foreach (RevitLinkModel rlm in listReturn)
				{
					if ((bool)rlm.RevitLinkType.CanBeHidden(vm.View))
					{
						// A new model per view keeps each view's checkbox for a link separate from
						// the same link under other views.
						RevitLinkModel rlmTmp = new RevitLinkModel(rlm.RevitLinkType, rlm.OptionSet, doc);

						if ((bool)!rlmTmp.RevitLinkType.IsHidden(vm.View))
							rlmTmp.IsChecked = true;

						vm.RevitLinks.Add(rlmTmp);
					}
				}

				// The view is added even when no link can be hidden in it. Unlike the by-link
				// tree, such views stay in the list with an empty link list.
				vg.Views.Add(vm);
			}
		}

		foreach (ViewGroup vgTmp in vgList)
			vgTmp.Views = new ObservableCollection<ViewModel>(vgTmp.Views.OrderBy(vmTmp => vmTmp.View.Name).ToList());

		// Assigned only after the groups are complete, so the bound tree sees the finished
		// collection in one step.
		RevitLinksVisibilityByView = new ObservableCollection<ViewGroup>(vgList);
	}

	private void RefreshCADLinks()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(RefreshCADLinks)}");

		// Replaces the CAD grid rows with the current CAD link list.
		CADLinks = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(doc));
	}

	private void Close_Click(object sender, RoutedEventArgs e)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(Close_Click)}");

		Close();
	}

	/// <summary>
	/// Writes the per-link messages to a text file next to the model and opens it. For a local
	/// model the folder is that of doc.PathName; for a cloud model it is the folder of the
	/// workspace path returned by GetGarbeRenXML. Example: a model saved as X:\Job\Model.rvt
	/// produces X:\Job\Repath Link Errors.txt.
	/// </summary>
	private void ShowErrorReport(string Header, int NumSelected, int NumUpdated, List<string> ReportMessages)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ShowErrorReport)}");

		FileInfo tempError;
		string txtError, cloudModelPath, strDir;
		int indx;

		if ((bool)doc.IsModelInCloud)
		{
			cloudModelPath = GarbeRenDefaults.GetGarbeRenXML(doc);
			strDir = cloudModelPath;
			indx = strDir.LastIndexOf(ACCDocsName);

			if (indx > -1)
				strDir = strDir.Substring(0, indx);

			tempError = new FileInfo(cloudModelPath);
		}
		else
		{
			tempError = new FileInfo(doc.PathName);
		}

		// The file name is fixed, so each report replaces the previous one in that folder.
		txtError = tempError.DirectoryName + @"\Repath Link Errors.txt";

		try
		{
			// Any existing report is deleted before a new one is created.
			if ((bool)File.Exists(txtError))
				File.Delete(txtError);

			using (StreamWriter sw = File.CreateText(txtError))
			{
				sw.WriteLine("User = " + Environment.UserName);
				// The time stamp uses the month without a leading zero, a two-digit day and year,
				// and 24-hour time with dashes instead of colons.
				sw.WriteLine("Date = " + DateAndTime.Now.ToString("M-dd-yy HH-mm-ss"));
				sw.WriteLine(Header);
				// Example: 5 selected links with 3 loaded gives "3 of 5 link paths updated."
				sw.WriteLine(Conversions.ToString(NumUpdated) + " of " + Conversions.ToString(NumSelected) + " link paths updated.");
				sw.WriteLine();

				foreach (string strTmp in ReportMessages)
					sw.WriteLine(strTmp);
			}

			// Open file in Text Editor
			BackwardCompatibleFactory.ProcessStart(txtError);
		}
		catch (Exception ex)
		{
			// A failure to write or open the file is shown in a dialog and logged, and nothing is
			// rethrown to the calling command.
			Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("showing the error report");
			Logger.LogError(nameof(ShowErrorReport), ex);
		}
	}

	/// <summary>
	/// Picks the cloud Revit model in items that matches linkName, or returns null when none
	/// matches. With LatestLSV off, it needs an exact name match once ".rvt" is removed. With
	/// LatestLSV on, it keeps every model whose name contains the link's stem and returns the one
	/// with the greatest version sort key. If anything throws on that path, it falls back to the
	/// exact match.
	/// </summary>
	public APSItem GetAPSItemLink(string linkName, List<APSItem> items)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(GetAPSItemLink)}");

		APSItem itm;
		APSItem model = null;

		// Only APSRevitCloudModel items are kept, so any non-null result can be cast to that type
		// by the callers.
		var revitModels = items.Where(x => x is APSRevitCloudModel).ToList();

		if (LatestLSV)
		{
			try
			{
				// Remove Unmatching Names
				if (linkName.Contains("lsV"))
				{
					// The match on "lsV" is case-sensitive. When "-lsV" is not found, the whole
					// name, ".rvt" included, is used as the stem.
					var NewName = linkName;
					// Example: "Tower-lsV03.rvt" is cut at the last "-lsV" to the stem "Tower".
					// Models "Tower-lsV02" and "Tower-lsV04" both stay, and so does any other name
					// containing "Tower".
					int index = NewName.LastIndexOf("-lsV");
					if (index >= 0)
						NewName = NewName.Substring(0, index);
					// RemoveAll keeps the models whose name contains the stem; it is a substring
					// test, not an equality test.
					revitModels.RemoveAll(x => !x.Name.Contains(NewName));
				}
				else
				{
					// A link name without "lsV" keeps every model whose name contains the link
					// name with each ".rvt" removed.
					revitModels.RemoveAll(x => !x.Name.Contains(linkName.Replace(".rvt", "")));
				}

				// Sort by revision number
				revitModels = revitModels.OrderBy(x => APSTools.GetSortKeyForVersion(x.NameWithoutExtension)).ToList();

				// Get the last one
				model = revitModels.LastOrDefault();
			}
			catch (Exception ex)
			{
				// Any failure in the filtering or version sorting falls back to the exact-name
				// lookup, which returns null when nothing matches.
				model = revitModels.Where(itm => itm.NameWithoutExtension == linkName.Replace(".rvt", "")).FirstOrDefault();
			}
		}
		else
		{
			// Exact, case-sensitive match: "Arch.rvt" matches only a model whose name without
			// extension is "Arch".
			model = revitModels.Where(itm => itm.NameWithoutExtension == linkName.Replace(".rvt", "")).FirstOrDefault();
		}

		itm = model;
		return itm;
	}

	/// <summary>
	/// Gate run before the repath commands. SettingTools.IsGarbeRenAvailableForCloudModel returns
	/// an indexable result. Element 0 compared with false stops the command, and element 1 is shown
	/// to the user as the reason.
	/// </summary>
	private bool IsCloudModelSafeToProceed()
    {
        object tupleCheck = SettingTools.IsGarbeRenAvailableForCloudModel(doc);
        // The result is read through late binding, so its element types are checked only at run
        // time.
        if (Operators.ConditionalCompareObjectEqual(NewLateBinding.LateIndexGet(tupleCheck, new object[] { 0 }, null), false, false))
        {
            MessageBox.Show(Conversions.ToString(NewLateBinding.LateIndexGet(tupleCheck, new object[] { 1 }, null)), "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            return false;
        }
        return true;
    }

	/// <summary>
	/// Each read builds a new RelayCommand around the same execute and can-execute methods.
	/// </summary>
	public ICommand LoginLogoutCommand
	{
		get { return new RelayCommand(obj => LoginLogout_Execute(), LoginLogout_CanExecute); }
	}

	/// <summary>
	/// Refreshes the button label every time the command's availability is evaluated, and always
	/// returns true.
	/// </summary>
	private bool LoginLogout_CanExecute(object obj)
	{
		SetAuthenticationButtonLabel();
		SetUserInformation();

		return true;
	}

	/// <summary>
	/// Logs in when OAuthHandler.User is null. Otherwise it logs out by disabling the token and
	/// clearing the static User, so the next click logs in again.
	/// </summary>
	private void LoginLogout_Execute()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(LoginLogout_Execute)}");

		var authHandler = new OAuthHandler(null, null);

		if (OAuthHandler.User is null)
			authHandler.Authorize();  // our Login button
		else
		{
			var tokenHandler = new TokenHandler(null);
			tokenHandler.DisableToken();
			OAuthHandler.User = null;
		}

		// Refreshes the bound label after the sign-in state has changed.
		SetUserInformation();
	}

	public ICommand FindReplaceCloudLinksCommand
	{
		get { return new RelayCommand(cond => FindReplaceCloudLinksCommand_Execute((GlobalParameterOptCond)cond), FindReplaceCloudLinksCommand_CanExecute); }
	}

	/// <summary>
	/// Enabled only on the Revit tab with at least one row selected, a current APS token and a
	/// cloud host document. The CAD tab returns false right away.
	/// </summary>
	private bool FindReplaceCloudLinksCommand_CanExecute(object obj)
	{
		bool bRtn = false;

		if (tcLinks.SelectedIndex == 0)
		{
			if ((bool)(dgRevitLinks.SelectedItems.Count > 0))
			{
				if (TokenHandler.CurrentToken is not null && doc.IsModelInCloud)
				{
					bRtn = true;
				}
				else
				{
					bRtn = false;
				}
			}
			else
			{
				bRtn = false;
			}
		}
		else if (tcLinks.SelectedIndex == 1)
		{
			return false;
		}

		return bRtn;
	}

	/// <summary>
	/// Repaths the selected Revit links to cloud models under an APS folder picked in
	/// FindAndReplaceRevit. For each link it finds the subfolder named by the link's path, searches
	/// for it below the picked folder, and picks the model with GetAPSItemLink. It then loads the
	/// link from the cloud path built from the host document's region and the model's GUIDs. The
	/// find and replace strings appear only in the report header; each new path comes from the APS
	/// lookup.
	/// </summary>
	private void FindReplaceCloudLinksCommand_Execute(GlobalParameterOptCond cond)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(FindReplaceCloudLinksCommand_Execute)}");

        if (!IsCloudModelSafeToProceed())
            return;

        // The dialog is seeded with FilePath of the first selected row, read by late binding.
        // CanExecute ensures there is at least one selected row.
        FindAndReplaceRevit dialog = new FindAndReplaceRevit(doc, Conversions.ToString(NewLateBinding.LateGet(dgRevitLinks.SelectedItems[0], null, "FilePath", new object[0], null, null, null)), true);
		bool? bShow = dialog.ShowDialog();

		// Continues only when the dialog did not return false or null and FindWhat is not empty.
		if ((bool)(bShow != false) && (bool)!string.IsNullOrEmpty(dialog.FindWhat) && (bool)(bShow is not null))
		{
			// Without a target folder there is nothing to search, so the command stops before any
			// link is touched.
			if (dialog.APSFolder is null)
			{
				MessageBox.Show("No APS folder was selected. Please use the browse button to select a target folder.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
				return;
			}

			List<string> rptLst = new List<string>();
			int cntSel = 0;
			int cntReplaced = 0;

			if (tcLinks.SelectedIndex == 0)
			{
				cntSel = dgRevitLinks.SelectedItems.Count;

				foreach (RevitLinkModel rlm in dgRevitLinks.SelectedItems)
				{
					string oldPath = "";
					string path = "";

					try
					{
						var linkType = rlm.RevitLinkType;
						var linkName = rlm.LinkName;

						oldPath = rlm.FilePath;

						// Links without a file path are reported as failed and skipped; they still
						// count in cntSel.
						if (string.IsNullOrEmpty(oldPath))
						{
							rptLst.Add($"FAILED: Link '{rlm.LinkName}' has no file path. Skipping.");

							Logger.LogDebug($"{nameof(LinkManager)}.{nameof(FindReplaceCloudLinksCommand_Execute)} - Link '{rlm.LinkName}' has no file path. Skipping.");
							continue;
						}

						// LinkTools derives, from the old path and its slash style, the subfolder
						// that will be searched for in the target folder.
						var pickSlash = LinkTools.PickSlash(oldPath);
						var subPath = LinkTools.GetSubPath(oldPath, pickSlash, linkName);
						// SearchOption.AllDirectories searches every level below the picked
						// folder, and a null result means no folder matched or the call failed.
						var model = APSTools.GetAPSFolder(dialog.APSFolder.HubId, dialog.APSFolder.ProjectId, dialog.APSFolder.Id, subPath, SearchOption.AllDirectories);

						if (model is null)
						{
							rptLst.Add($"FAILED: APS folder not found for subfolder '{subPath}' in link '{rlm.LinkName}'. The folder may not exist or the connection failed.");

							Logger.LogDebug($"{nameof(LinkManager)}.{nameof(FindReplaceCloudLinksCommand_Execute)} - APS folder not found for subfolder '{subPath}' in link '{rlm.LinkName}'. The folder may not exist or the connection failed.");
							continue;
						}

						var lst = APSTools.GetAPSItems(dialog.APSFolder.ProjectId, model.Id);
						// The match uses the link type's name, so the LatestLSV rules in
						// GetAPSItemLink apply here too.
						var model1 = GetAPSItemLink(linkType.Name, lst);

						if (model1 is null)
						{
							rptLst.Add($"FAILED: No matching cloud model found for '{linkType.Name}' in the target APS folder.");

							Logger.LogDebug($"{nameof(LinkManager)}.{nameof(FindReplaceCloudLinksCommand_Execute)} - No matching cloud model found for '{linkType.Name}' in the target APS folder.");
							continue;
						}

						if (model1 is APSRevitCloudModel)
						{
							APSRevitCloudModel revitModel = (APSRevitCloudModel)model1;
							var modelGuid = new Guid(revitModel.ModelGuid);
							var projGuid = new Guid(revitModel.ProjectGuid);

							// The user-visible path is built only for the report; LoadFrom below
							// is given the ModelPath itself.
							path = ModelPathUtils.ConvertModelPathToUserVisiblePath(ModelPathUtils.ConvertCloudGUIDsToCloudPath(doc.GetCloudModelPath().Region, projGuid, modelGuid));
							rptLst.Add("Old path = " + oldPath);
							rptLst.Add("New path = " + path);

							try
							{
								// This link load runs outside any transaction of this window,
								// unlike the CAD branches, which wrap their loads in one.
								linkType.LoadFrom(ModelPathUtils.ConvertCloudGUIDsToCloudPath(doc.GetCloudModelPath().Region, projGuid, modelGuid), null);
								rptLst.Add("SUCCESS: Link path updated.");
								// checked arithmetic throws on overflow rather than wrapping the
								// count.
								cntReplaced = checked(cntReplaced + 1);
							}
							catch (Exception ex)
							{
								rptLst.Add($"FAILED: File not found at {path}, link path was NOT updated.");

								Logger.LogWarning(ex);
							}
						}
					}
					catch (Exception ex)
					{
						// An error before the load is recorded with its message and the loop moves
						// on to the next link.
						rptLst.Add(ex.Message);
						rptLst.Add("FAILED: Unknown Error while trying to replace cloud folder path.");

						Logger.LogError(nameof(FindReplaceCloudLinksCommand_Execute), ex);
					}
				}

				// Refreshes the grid once after the whole selection has been processed, so its
				// rows show the new paths.
				RefreshRevitLinks();
			}

			// Example: 2 of 4 links loaded gives "2 of 4 link paths updated." with a Yes/No choice
			// to open the report.
			var rtnShow = MessageBox.Show(Conversions.ToString(cntReplaced) + " of " + Conversions.ToString(cntSel) + " link paths updated. Would you like to view report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Asterisk);

			if (rtnShow == MessageBoxResult.Yes)
				ShowErrorReport("Find what = " + dialog.FindWhat + "\r\nReplace with = " + dialog.ReplaceWith, cntSel, cntReplaced, rptLst);
		}
	}

	public ICommand FindReplaceLinksCommand
	{
		get { return new RelayCommand(cond => FindReplaceLinksCommand_Execute((GlobalParameterOptCond)cond), FindReplaceLinksCommand_CanExecute); }
	}

	/// <summary>
	/// Needs at least one selected row in the grid of the active tab; any other tab index disables
	/// the command.
	/// </summary>
	private bool FindReplaceLinksCommand_CanExecute(object obj)
	{
		if (tcLinks.SelectedIndex == 0)
		{
			if ((bool)(dgRevitLinks.SelectedItems.Count > 0))
				return true;
			else
			{
				return false;
			}
		}
		else if (tcLinks.SelectedIndex == 1)
		{
			if ((bool)(dgCADLinks.SelectedItems.Count > 0))
				return true;
			else
			{
				return false;
			}
		}
		else
		{
			return false;
		}
	}

	/// <summary>
	/// Repaths selected links by plain string replacement. Tab 0 handles Revit links with
	/// FindAndReplaceRevit, loading each outside a transaction. Tab 1 handles CAD links with the
	/// common FindAndReplace dialog, all inside one transaction. A link is loaded only when its new
	/// path differs from the old one ignoring case and the new file exists on disk.
	/// </summary>
	private void FindReplaceLinksCommand_Execute(GlobalParameterOptCond cond)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(FindReplaceLinksCommand_Execute)}");

        if (!IsCloudModelSafeToProceed())
            return;

        switch (tcLinks.SelectedIndex)
		{
			case 0:
				{
					// The false argument opens the dialog in its local-path mode, where the cloud
					// find-replace command passes true.
					FindAndReplaceRevit dialog = new FindAndReplaceRevit(doc, Conversions.ToString(NewLateBinding.LateGet(dgRevitLinks.SelectedItems[0], null, "FilePath", new object[0], null, null, null)), false);
					bool? bShow = dialog.ShowDialog();

					if ((bool)(bShow != false) && (bool)!string.IsNullOrEmpty(dialog.FindWhat) && (bool)(bShow is not null))
					{
						int cntSel = dgRevitLinks.SelectedItems.Count;
						List<string> rptLst = new List<string>();
						int cntReplaced = 0;

						foreach (RevitLinkModel rlm in dgRevitLinks.SelectedItems)
						{
							string path = "";

							try
							{
								var tmp = rlm.RevitLinkType;
								string oldPath = "";

								// External file references give their absolute path as a
								// user-visible string; other links fall back to the model's
								// FilePath.
								if ((bool)tmp.IsExternalFileReference())
								{
									oldPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(tmp.GetExternalFileReference().GetAbsolutePath());
									// String.Replace is case-sensitive. Example:
									// "P:\Jobs\A\Arch.rvt" with find "\A\" and replace "\B\"
									// becomes "P:\Jobs\B\Arch.rvt".
									path = oldPath.Replace(dialog.FindWhat, dialog.ReplaceWith);
									// Forward slashes become backslashes before the comparison and
									// File.Exists, so the new path is always tested in Windows
									// form.
									path = path.Replace("/", @"\");
									rptLst.Add("Old path = " + oldPath);
									rptLst.Add("New path = " + path);

									// The comparison ignores case, so a replacement that only
									// changes letter case is reported as NO CHANGE and not loaded.
									if (string.CompareOrdinal(oldPath.ToLower(), path.ToLower()) != 0)
									{
										// The new file has to be reachable from this machine;
										// otherwise the link keeps its old path and a failure is
										// reported.
										if (File.Exists(path))
										{
											tmp.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(path), null);
											cntReplaced = checked(cntReplaced + 1);
											rptLst.Add("SUCCESS: Link path updated.");
										}
										else
										{
											rptLst.Add($"FAILED: File not found at {path}, link path was NOT updated.");
										}
									}
									else
									{
										rptLst.Add("NO CHANGE: Old and New path are the same.");
									}

									// An empty line separates each link's entries in the report.
									rptLst.Add("");
								}
								else
								{
									// Same replacement rules, applied to the FilePath the model
									// reports for the link.
									oldPath = rlm.FilePath;
									path = oldPath.Replace(dialog.FindWhat, dialog.ReplaceWith);
									path = path.Replace("/", @"\");
									rptLst.Add("Old path = " + oldPath);
									rptLst.Add("New path = " + path);

									if (string.CompareOrdinal(oldPath.ToLower(), path.ToLower()) != 0)
									{
										if (File.Exists(path))
										{
											tmp.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(path), null);
											cntReplaced = checked(cntReplaced + 1);
											rptLst.Add("SUCCESS: Link path updated.");
										}
										else
										{
											rptLst.Add($"FAILED: File not found at {path}, link path was NOT updated.");
										}
									}
									else
									{
										rptLst.Add("NO CHANGE: Old and New path are the same.");
									}

									rptLst.Add("");
								}
							}
							catch (Exception ex)
							{
								rptLst.Add(ex.Message);
								rptLst.Add("FAILED: Unknown Error while trying to replace folder path.");

								Logger.LogError(nameof(FindReplaceLinksCommand_Execute), ex);
							}
						}

						RefreshRevitLinks();

						var rtnShow = MessageBox.Show(Conversions.ToString(cntReplaced) + " of " + Conversions.ToString(cntSel) + " link paths updated. Would you like to view report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Asterisk);

						if (rtnShow == MessageBoxResult.Yes)
							ShowErrorReport("Find what = " + dialog.FindWhat + "\r\nReplace with = " + dialog.ReplaceWith, cntSel, cntReplaced, rptLst);
					}

					break;
				}

			case 1:
				{
					// CAD links use the common dialog, which has no path seed and no cloud mode.
					Common.Views.FindAndReplace dialog = new Common.Views.FindAndReplace();
					bool? bShow = dialog.ShowDialog();

					if ((bool)(bShow != false) && (bool)!string.IsNullOrEmpty(dialog.FindWhat) && (bool)(bShow is not null))
					{
						int cntSel = dgCADLinks.SelectedItems.Count;
						List<string> rptLst = new List<string>();
						int cntReplaced = 0;

						// All CAD loads share one transaction. Errors are caught per link inside
						// it, so one failing link does not roll back the others.
						using (Transaction tran = new Transaction(doc, "Find and Replace CAD Links"))
						{
							tran.Start();

							foreach (CADLinkModel clm in dgCADLinks.SelectedItems)
							{
								string path = "";

								try
								{
									var tmp = clm.CADLinkType;
									string oldPath = "";

									if ((bool)tmp.IsExternalFileReference())
										oldPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(tmp.GetExternalFileReference().GetAbsolutePath());
									else
									{
										// Links that are not external file references are read
										// through their CAD external resource reference, and
										// InSessionPath gives their current location.
										oldPath = tmp.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.CADLink).InSessionPath;

										// Cloud Model Paths do not show up like normal source files
										// There is no File exists path, need to reference the ACCDoc folder
										string ACCDocs = "";

										if ((bool)doc.IsModelInCloud && oldPath.Contains("Autodesk Docs://"))
										{
											// Find ACC Doc path
											var WSGarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);

											string strDir;
											int indx;

											strDir = WSGarbeRenXML;
											// Example: the workspace path
											// D:\Sync\ACCDocs\Hub\Proj\ws.xml is cut at the last
											// "ACCDocs\" to D:\Sync\, and the marker appended
											// again gives D:\Sync\ACCDocs\. When the marker is
											// absent, the whole path is kept and the marker is
											// appended to it.
											indx = strDir.LastIndexOf(ACCDocsName);

											if (indx > -1)
												strDir = strDir.Substring(0, indx);

											ACCDocs = strDir + ACCDocsName;

											oldPath = oldPath.Replace("Autodesk Docs://", ACCDocs);
										}
									}

									path = oldPath.Replace(dialog.FindWhat, dialog.ReplaceWith);
									path = path.Replace("/", @"\");
									rptLst.Add("Old path = " + oldPath);
									rptLst.Add("New path = " + path);

									if (string.CompareOrdinal(oldPath.ToLower(), path.ToLower()) != 0)
									{
										if (File.Exists(path))
										{
											// CADLinkType.LoadFrom takes the plain path string,
											// not a ModelPath.
											tmp.LoadFrom(path);
											cntReplaced = checked(cntReplaced + 1);
											rptLst.Add("SUCCESS: Link path updated.");
										}
										else
										{
											rptLst.Add($"FAILED: File not found at {path}, link path was NOT updated.");
										}
									}
									else
									{
										rptLst.Add("NO CHANGE: Old and New path are the same.");
									}

									rptLst.Add("");
								}
								catch (Exception ex)
								{
									rptLst.Add(ex.Message);
									rptLst.Add("FAILED: Unknown Error while trying to replace folder path.");

									Logger.LogError(nameof(FindReplaceLinksCommand_Execute), ex);
								}
							}

							// Commits the loads that succeeded; reported failures left nothing to
							// undo.
							tran.Commit();
						}

						// Reloads the CAD grid rows after the commit so they show the new paths.
						RefreshCADLinks();

						var rtnShow = MessageBox.Show(Conversions.ToString(cntReplaced) + " of " + Conversions.ToString(cntSel) + " link paths updated. Would you like to view report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Asterisk);

						if (rtnShow == MessageBoxResult.Yes)
							ShowErrorReport("Find what = " + dialog.FindWhat + "\r\nReplace with = " + dialog.ReplaceWith, cntSel, cntReplaced, rptLst);
					}

					break;
				}
		}
	}

	public ICommand PickNewFolderCommand
	{
		get { return new RelayCommand(cond => PickNewFolderCommand_Execute((GlobalParameterOptCond)cond), PickNewFolderCommand_CanExecute); }
	}

	/// <summary>
	/// Same rule as the other local commands: a selection in the active tab's grid, with any other
	/// tab disabling it.
	/// </summary>
	private bool PickNewFolderCommand_CanExecute(object obj)
	{
		if (tcLinks.SelectedIndex == 0)
		{
			if ((bool)(dgRevitLinks.SelectedItems.Count > 0))
			{
				return true;
			}
			else
			{
				return false;
			}
		}
		else if (tcLinks.SelectedIndex == 1)
		{
			if ((bool)(dgCADLinks.SelectedItems.Count > 0))
				return true;
			else
			{
				return false;
			}
		}
		else
		{
			return false;
		}
	}

	public ICommand PickNewCloudFolderCommand
	{
		get { return new RelayCommand(cond => PickNewCloudFolderCommand_Execute((GlobalParameterOptCond)cond), PickNewCloudFolderCommand_CanExecute); }
	}

	/// <summary>
	/// Enabled only on the Revit tab with a selection, a current APS token and a cloud host
	/// document; the CAD tab returns false.
	/// </summary>
	private bool PickNewCloudFolderCommand_CanExecute(object obj)
	{
		bool bRtn = false;

		if (tcLinks.SelectedIndex == 0)
		{
			if ((bool)(dgRevitLinks.SelectedItems.Count > 0))
			{
				if (TokenHandler.CurrentToken is not null && doc.IsModelInCloud)
				{
					bRtn = true;
				}
				else
				{
					bRtn = false;
				}
			}
			else
			{
				bRtn = false;
			}
		}
		else if (tcLinks.SelectedIndex == 1)
		{
			return false;
		}

		return bRtn;
	}

    /// <summary>
    /// Lets the user browse to an APS folder and reloads each selected Revit link from the model in
    /// that folder whose name matches it. A matched model is loaded only when its cloud path
    /// contains the link type name. The report header shows the folder part of the first matched
    /// path.
    /// </summary>
    private void PickNewCloudFolderCommand_Execute(GlobalParameterOptCond cond)
    {
        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(PickNewCloudFolderCommand_Execute)}");

        if (!IsCloudModelSafeToProceed())
            return;

        // false and null are passed straight to HubsBrowserViewModel; the chosen folder is read
        // back from SelFolder after the dialog closes.
        HubsBrowserViewModel hubsBrowserViewModel = new HubsBrowserViewModel(false, null);
        HubsBrowser hubsBrowser = new HubsBrowser(hubsBrowserViewModel);
        int cntSel = 0;
        int cntReplaced = 0;
        List<string> rptLst = new List<string>();
        string newFolder = "";

        var showDlg = hubsBrowser.ShowDialog();

        if ((bool)(showDlg == true))
        {
            var selFolder = hubsBrowserViewModel.SelFolder;
            var objType = selFolder.DependencyObjectType.SystemType.GUID;
            var project = APSTools.GetAPSProject(selFolder.HubId, selFolder.ProjectId);
            var hub = APSTools.GetAPSHub(selFolder.HubId);
            // The items of the chosen folder are listed once and reused for every selected link.
            var lst = APSTools.GetAPSItems(project.Id, selFolder.Id);
            // This starting value is replaced by each matched model's own project GUID before it
            // is used.
            var projGuid = doc.GetCloudModelPath().GetProjectGUID();
            cntSel = dgRevitLinks.SelectedItems.Count;

            foreach (RevitLinkModel rlm in dgRevitLinks.SelectedItems)
            {
                string oldPath = "";
                string path = "";

                try
                {
                    oldPath = rlm.FilePath;

                    var tmp = rlm.RevitLinkType;
                    // The match follows GetAPSItemLink, so LatestLSV decides between an exact-name
                    // match and the greatest version.
                    var model = GetAPSItemLink(rlm.RevitLinkType.Name, lst);

                    if (model is null)
                    {
                        rptLst.Add($"FAILED: No matching cloud model found for '{rlm.RevitLinkType.Name}' in the target APS folder.");
                        Logger.LogDebug($"{nameof(LinkManager)}.{nameof(PickNewCloudFolderCommand_Execute)} - No matching cloud model found for '{rlm.RevitLinkType.Name}' in the target APS folder.");
                        continue;
                    }

                    if (model is APSRevitCloudModel)
                    {
                        APSRevitCloudModel revitModel = (APSRevitCloudModel)model;
                        var modelGuid = new Guid(revitModel.ModelGuid);
                        projGuid = new Guid(revitModel.ProjectGuid);

                        path = ModelPathUtils.ConvertModelPathToUserVisiblePath(ModelPathUtils.ConvertCloudGUIDsToCloudPath(doc.GetCloudModelPath().Region, projGuid, modelGuid));
                        rptLst.Add("Old path = " + oldPath);
                        rptLst.Add("New path = " + path);

                        // A case-sensitive substring test against the link type name. Example: a
                        // link type "Tower.rvt" accepts ".../Design/Tower.rvt" and rejects
                        // ".../Design/Podium.rvt".
                        if (path.Contains(tmp.Name))
                        {
                            // Reassigned on every match until the first link loads successfully.
                            // Removing "/" plus the type name turns ".../Design/Tower.rvt" into
                            // ".../Design".
                            if (cntReplaced == 0)
                                newFolder = path.Replace(@"/" + rlm.RevitLinkType.Name, "");

                            try
                            {
                                // The link is loaded from the ModelPath built from the host
                                // document's region and the matched model's GUIDs.
                                tmp.LoadFrom(ModelPathUtils.ConvertCloudGUIDsToCloudPath(doc.GetCloudModelPath().Region, projGuid, modelGuid), null);
                                cntReplaced = checked(cntReplaced + 1);
                                rptLst.Add("SUCCESS: Link path updated.");
                            }
                            catch (Exception ex)
                            {
                                rptLst.Add($"FAILED: File not found at {path}, link path was NOT updated.");

                                Logger.LogError(nameof(PickNewCloudFolderCommand_Execute), ex);
                            }
                        }
                        else
                        {
                            rptLst.Add($"FAILED: File does not match {tmp.Name}, link path was NOT updated.");
                        }
                    }
                }
                catch (Exception ex)
                {
                    rptLst.Add(ex.Message);
                    rptLst.Add("FAILED: Unknown Error while picking new cloud model folder path.");

                    Logger.LogError(nameof(PickNewCloudFolderCommand_Execute), ex);
                }
            }

            // Refreshes the grid once, after the whole selection has been processed.
            RefreshRevitLinks();
        }

        var rtnShow = MessageBox.Show(Conversions.ToString(cntReplaced) + " of " + Conversions.ToString(cntSel) + " link paths updated. Would you like to view report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Asterisk);

        if (rtnShow == MessageBoxResult.Yes)
            ShowErrorReport("New folder = " + newFolder, cntSel, cntReplaced, rptLst);
    }

	public ICommand SelectAllLinksCommand
	{
		get { return new RelayCommand(cond => SelectAllLinksCommand_Execute((GlobalParameterOptCond)cond), SelectAllLinksCommand_CanExecute); }
	}

	/// <summary>
	/// Always enabled; the execute method does nothing when the active tab is neither 0 nor 1.
	/// </summary>
	private bool SelectAllLinksCommand_CanExecute(object obj)
	{
		return true;
	}

	/// <summary>
	/// Selects every row of the active tab's grid and focuses it. This satisfies the selection
	/// checks of the other commands.
	/// </summary>
	private void SelectAllLinksCommand_Execute(GlobalParameterOptCond cond)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(SelectAllLinksCommand_Execute)}");

		if (tcLinks.SelectedIndex == 0)
		{
			dgRevitLinks.SelectAll();
			dgRevitLinks.Focus();
		}
		else if (tcLinks.SelectedIndex == 1)
		{
			dgCADLinks.SelectAll();
			dgCADLinks.Focus();
		}
	}

	public ICommand EditLinkedProjectCommand
	{
		get { return new RelayCommand(_ => OnEditLinkedProject(), _ => CanEditLinkedProject()); }
	}

	/// <summary>
	/// Enabled only on the Revit tab with exactly one selected row.
	/// </summary>
	private bool CanEditLinkedProject()
	{
		return tcLinks.SelectedIndex == 0 && dgRevitLinks.SelectedItems.Count == 1;
	}

	/// <summary>
	/// Hands one loaded Revit link over to an edit session. It checks the selection, that the link
	/// has a file path and that the host document has been saved. It then finds the loaded link
	/// instance and its document, closes this window and starts EditLinkedProjectService. Any
	/// exception shows an error dialog, is logged and clears the session.
	/// </summary>
	private void OnEditLinkedProject()
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(OnEditLinkedProject)}");

		try
		{
			// Repeats the CanExecute rule because the method can also be reached while the
			// selection is changing.
			if (dgRevitLinks.SelectedItems.Count != 1)
			{
				MessageBox.Show("Please select exactly one Revit Link to edit.", "Edit Linked Project", MessageBoxButton.OK, MessageBoxImage.Asterisk);
				return;
			}

			var selectedLink = (RevitLinkModel)dgRevitLinks.SelectedItems[0];
			if (selectedLink?.RevitLinkType == null)
			{
				MessageBox.Show("Invalid link selection.", "Edit Linked Project", MessageBoxButton.OK, MessageBoxImage.Warning);
				return;
			}

			if (string.IsNullOrEmpty(selectedLink.FilePath))
			{
				MessageBox.Show("This link can't be opened for editing because its file location isn't available. The link may be unloaded or its file has moved — reload the link, then try again.", "Edit Linked Project", MessageBoxButton.OK, MessageBoxImage.Warning);
				return;
			}

			if (string.IsNullOrEmpty(doc.PathName))
			{
				MessageBox.Show("The current document must be saved before using this feature.", "Edit Linked Project", MessageBoxButton.OK, MessageBoxImage.Warning);
				return;
			}

			var linkName = selectedLink.LinkName;
			var linkType = selectedLink.RevitLinkType;

			// Find the currently loaded link instance
			Document linkedDoc = null;
			// Matching is a substring test on instance names, and the first instance in collector
			// order wins. A link name that also occurs inside another link's instance name can
			// therefore resolve to that other instance.
			foreach (RevitLinkInstance inst in new FilteredElementCollector(doc).OfClass(typeof(RevitLinkInstance)).OfType<RevitLinkInstance>().ToList())
			{
				if (inst.Name.Contains(linkName))
				{
					// The instance's full name replaces the link name passed to the session.
					linkName = inst.Name;
					linkedDoc = inst.GetLinkDocument();
					break;
				}
			}

			// GetLinkDocument gives no document for an unloaded link, so the user is asked to load
			// it first.
			if (linkedDoc == null)
			{
				MessageBox.Show("Could not resolve the linked project document. Make sure the link is loaded.", "Edit Linked Project", MessageBoxButton.OK, MessageBoxImage.Warning);
				return;
			}

			var linkedProjectPath = linkedDoc.PathName;

			// The window is closed before the session begins, and the session then works on uiApp
			// and doc directly.
			base.Close();

			var service = new GarbeRen.Revit.EditLinkedProject.Services.EditLinkedProjectService();
			service.BeginSession(uiApp, doc, linkType, linkName, linkedProjectPath);
		}
		catch (Exception ex)
		{
			Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing the linked project");
			Logger.LogError(nameof(OnEditLinkedProject), ex);
			// Clears any half-started session state, so a failed attempt does not leave a session
			// behind.
			EditLinkedProject.Services.EditLinkedProjectSession.ClearSession();
		}
	}

	public ICommand ReloadLinksCommand
	{
		get { return new RelayCommand(cond => ReloadLinksCommand_Execute((GlobalParameterOptCond)cond), ReloadLinksCommand_CanExecute); }
	}

	/// <summary>
	/// Needs a selection in the active tab's grid; any other tab disables the command.
	/// </summary>
	private bool ReloadLinksCommand_CanExecute(object obj)
	{
		if (tcLinks.SelectedIndex == 0)
		{
			if ((bool)(dgRevitLinks.SelectedItems.Count > 0))
				return true;
			else
			{
				return false;
			}
		}
		else if (tcLinks.SelectedIndex == 1)
		{
			if ((bool)(dgCADLinks.SelectedItems.Count > 0))
				return true;
			else
			{
				return false;
			}
		}
		else
		{
			return false;
		}
	}

	/// <summary>
	/// Reloads the selected links of the active tab. On the Revit tab with LatestLSV on, each link
	/// is first loaded from the greatest-version match of its name in the link's parent APS folder.
	/// Any missing match or error falls back to a plain Reload. Revit links are handled without a
	/// transaction and CAD links inside one.
	/// </summary>
	private void ReloadLinksCommand_Execute(GlobalParameterOptCond cond)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ReloadLinksCommand_Execute)}");

        if (tcLinks.SelectedIndex == 0)
		{
			try
			{
				foreach (RevitLinkModel rlmTmp in dgRevitLinks.SelectedItems)
				{
					if ((bool)LatestLSV)
					{
						try
						{
							// Example: a FilePath ending in ".../Design/Arch/Tower.rvt" splits on
							// "/" so that the second-to-last segment is "Arch". That folder name
							// is then searched for below the project's first top-level folder.
							string[] pathArr = Strings.Split(rlmTmp.FilePath, "/");
							var hubs = APSTools.GetAPSHubs();
							var hub = APSTools.GetAPSHub(doc.GetHubId());
							var project = APSTools.GetAPSProject(doc.GetHubId(), doc.GetProjectId());
							var folders = APSTools.GetProjectTopAPSFolders(hub.Id, project.Id);
							// Only the first top-level folder is searched; a project without any
							// falls back to a plain reload.
							APSFolder topLevelFolder = folders.FirstOrDefault();
							if (topLevelFolder == null)
							{
								Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ReloadLinksCommand_Execute)} - No top-level folders found for project '{project.Id}'. Falling back to standard reload.");
								rlmTmp.RevitLinkType.Reload();
								continue;
							}
							// A path with fewer than two segments makes the index negative and
							// throws. The catch below then falls back to a plain reload.
							var model = APSTools.GetAPSFolder(hub.Id, project.Id, topLevelFolder.Id, pathArr[pathArr.Count() - 2], SearchOption.AllDirectories);
							var apsHub = hub;
							// If no folder was found, reading model.Id throws, and the catch below
							// reloads the link normally.
							var lst = APSTools.GetAPSItems(project.Id, model.Id);
							var linkType = rlmTmp.RevitLinkType;
							var model1 = GetAPSItemLink(rlmTmp.RevitLinkType.Name, lst);

							if (model1 is null)
							{
								Logger.LogDebug($"{nameof(LinkManager)}.{nameof(ReloadLinksCommand_Execute)} - No matching cloud model found for '{rlmTmp.RevitLinkType.Name}'. Falling back to standard reload.");
								rlmTmp.RevitLinkType.Reload();
								continue;
							}

							if (model1 is APSRevitCloudModel)
							{
								APSRevitCloudModel revitModel = (APSRevitCloudModel)model1;
								var modelGuid = new Guid(revitModel.ModelGuid);
								var projGuid = new Guid(revitModel.ProjectGuid);

								var path = ModelPathUtils.ConvertModelPathToUserVisiblePath(ModelPathUtils.ConvertCloudGUIDsToCloudPath(doc.GetCloudModelPath().Region, projGuid, modelGuid));
								linkType.LoadFrom(ModelPathUtils.ConvertCloudGUIDsToCloudPath(doc.GetCloudModelPath().Region, projGuid, modelGuid), null);
							}
						}
						catch (Exception ex)
						{
							// Every failure on the cloud path ends in a plain reload, so each
							// selected link is still reloaded once, and the exception is logged as
							// a warning.
							rlmTmp.RevitLinkType.Reload();

							Logger.LogWarning(ex);
						}
					}
					else
					{
						rlmTmp.RevitLinkType.Reload();
					}
				}
			}
			catch (Exception ex)
			{
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("reloading the Revit Links");
				Logger.LogError(nameof(ReloadLinksCommand_Execute), ex);
			}

			// The grid is refreshed whether or not the loop finished.
			RefreshRevitLinks();
		}
		else if (tcLinks.SelectedIndex == 1)
		{
			// CAD reloads run inside one transaction that is committed after the last selected
			// link.
			using (Transaction tran = new(doc, "Reload CAD Links"))
			{
				tran.Start();

				foreach (CADLinkModel clmTmp in dgCADLinks.SelectedItems)
					clmTmp.CADLinkType.Reload();

				tran.Commit();
			}

			RefreshCADLinks();
		}
	}

	public ICommand UnloadLinksCommand
	{
		get { return new RelayCommand(cond => UnloadLinksCommand_Execute((GlobalParameterOptCond)cond), UnloadLinksCommand_CanExecute); }
	}

	/// <summary>
	/// Besides deciding availability, this method sets IsRevitSelected from the active tab: false
	/// on tab 0 and true on tab 1. The setter then switches the local tooltips, so they follow the
	/// active tab.
	/// </summary>
	private bool UnloadLinksCommand_CanExecute(object obj)
	{
		if (tcLinks.SelectedIndex == 0)
		{
			IsRevitSelected = false;
			if ((bool)(dgRevitLinks.SelectedItems.Count > 0))
				return true;
			else
			{
				return false;
			}
		}
		else if (tcLinks.SelectedIndex == 1)
		{
			IsRevitSelected = true;
			if ((bool)(dgCADLinks.SelectedItems.Count > 0))
				return true;
			else
			{
				return false;
			}
		}
		else
		{
			return false;
		}
	}

	/// <summary>
	/// Unloads the selected links of the active tab. Revit link types are unloaded without a
	/// transaction of this window, and CAD link types inside one. On the Revit tab, errors are
	/// shown and logged, and the grid is refreshed afterwards.
	/// </summary>
	private void UnloadLinksCommand_Execute(GlobalParameterOptCond cond)
	{
		Logger.LogDebug($"{nameof(LinkManager)}.{nameof(UnloadLinksCommand_Execute)}");

		if (tcLinks.SelectedIndex == 0)
		{
			try
			{
				// The null argument is passed straight to RevitLinkType.Unload for each selected
				// link.
				foreach (RevitLinkModel rlmTmp in dgRevitLinks.SelectedItems)
					rlmTmp.RevitLinkType.Unload(null);

				RefreshRevitLinks();
			}
			catch (Exception ex)
			{
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("unloading the Revit Links");
				Logger.LogError(nameof(UnloadLinksCommand_Execute), ex);
			}

			RefreshRevitLinks();
		}
		else if (tcLinks.SelectedIndex == 1)
		{
			using (Transaction tran = new(doc, "Unload CAD Links"))
			{
				tran.Start();

				// The "Unload CAD Links" transaction unloads each selected CAD type.
				foreach (CADLinkModel clmTmp in dgCADLinks.SelectedItems)
					clmTmp.CADLinkType.Unload();

				tran.Commit();
			}

			RefreshCADLinks();
		}
    }

    /// <summary>
    /// Loads the XAML first, so the named elements exist before any property or refresh touches
    /// them. A cloud document only gets CloudVisibility set here. Its label, grids and trees are
    /// filled only when the public refresh methods are called later.
    /// </summary>
    public LinkManager(Document _doc, UIApplication _uiApp)
    {
        tmp = "Find and Replace any portion of selected link paths. Not available for cloud path links.";

        InitializeComponent();

        doc = _doc;
        uiApp = _uiApp;

        if ((bool)doc.IsModelInCloud)
            CloudVisibility = Visibility.Visible;
        else
        {
            // A local document has its label and user information set, both grids filled and both
            // visibility trees built straight away.
            CloudVisibility = Visibility.Hidden;
            SetUserInformation();
            SetAuthenticationButtonLabel();
            RefreshAllPaths();
            RefreshAllVisibility();
        }

        // Set last so that the bindings resolve against this window's own properties once they are
        // filled.
        DataContext = this;
    }

    /// <summary>
    /// Releases the external event and drops the handler when the window closes; it relies on
    /// exEvent having been assigned.
    /// </summary>
    private void Window_Closed(object sender, EventArgs e)
    {
        exEvent.Dispose();
        exEvent = null;
        handler = null;
    }

	/// <summary>
	/// Tab index 0 holds the Revit link grid and index 1 the CAD link grid; every command branches
	/// on this index.
	/// </summary>
	internal virtual TabControl tcLinks
	{
        get
        {
            return _tcLinks;
        }

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            _tcLinks = value;
        }
    }

	internal virtual DataGrid dgRevitLinks
	{
        get
        {
            return _dgRevitLinks;
        }

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            _dgRevitLinks = value;
        }
    }

	internal virtual DataGridTemplateColumn ImageColumn
	{
        get
        {
            return _ImageColumn;
        }

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            _ImageColumn = value;
        }
    }

	internal virtual DataGrid dgCADLinks
	{
        get
        {
            return _dgCADLinks;
        }

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            _dgCADLinks = value;
        }
    }

	/// <summary>
	/// Tab index 0 is the by-link visibility tree and index 1 the by-view tree.
	/// EvalAllRevitLinksVisibility and SaveLinkVisibility choose their source tree from it.
	/// </summary>
	internal virtual TabControl tcLinkVisibility
	{
        get
        {
            return _tcLinkVisibility;
        }

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            _tcLinkVisibility = value;
        }
    }

	/// <summary>
	/// Loads the window's XAML from its component resource; the _contentLoaded flag makes any later
	/// call return without loading again.
	/// </summary>
	[global::System.Diagnostics.DebuggerNonUserCode]
    [global::System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    public void InitializeComponent()
    {
        if (_contentLoaded)
        {
            return;
        }
        _contentLoaded = true;
        Uri resourceLocator = new Uri("/GarbeRen.Revit;V27.1.0.0;component/views/linkmanager.xaml", UriKind.Relative);

        global::System.Windows.Application.LoadComponent(this, resourceLocator);
    }

	/// <summary>
	/// Called for each numbered element while the XAML loads. Each case either stores the element
	/// in its property or attaches an event handler. Elements inside templates (ids 14–16 and
	/// 22–24) are wired through the style connector instead.
	/// </summary>
	[global::System.Diagnostics.DebuggerNonUserCode]
    [global::System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    [global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
    public void Connect(int connectionId, object target)
    {
        switch (connectionId)
        {
            // The window's own Closed event goes to Window_Closed, which disposes the external
            // event.
            case 1:
                ((LinkManager)target).Closed += new global::System.EventHandler(Window_Closed);
                break;
            case 2:
                tcLinks = (global::System.Windows.Controls.TabControl)target;
                break;
            // Checked and Unchecked both call GetLSVStatus, so every change of this checkbox flips
            // LatestLSV once.
            case 3:
                ((global::System.Windows.Controls.Primitives.ToggleButton)((global::System.Windows.Controls.CheckBox)target)).Checked += new global::System.Windows.RoutedEventHandler((object _, RoutedEventArgs _) => GetLSVStatus());
                ((global::System.Windows.Controls.Primitives.ToggleButton)((global::System.Windows.Controls.CheckBox)target)).Unchecked += new global::System.Windows.RoutedEventHandler((object _, RoutedEventArgs _) => GetLSVStatus());
                break;
            case 4:
                dgRevitLinks = (global::System.Windows.Controls.DataGrid)target;
                break;
            case 5:
                ImageColumn = (global::System.Windows.Controls.DataGridTemplateColumn)target;
                break;
            case 6:
                dgCADLinks = (global::System.Windows.Controls.DataGrid)target;
                break;
            case 7:
                ((global::System.Windows.Controls.Primitives.ButtonBase)((global::System.Windows.Controls.Button)target)).Click += new global::System.Windows.RoutedEventHandler(Close_Click);
                break;
            case 8:
                tcLinkVisibility = (global::System.Windows.Controls.TabControl)target;
                break;
            // Menu ids 9–13 and 17–21 are two matching sets of check, uncheck, expand, collapse
            // and option-set actions, one set for each visibility tab.
            case 9:
                ((global::System.Windows.Controls.MenuItem)target).Click += new global::System.Windows.RoutedEventHandler(CheckAllVisibility_Click);
                break;
            case 10:
                ((global::System.Windows.Controls.MenuItem)target).Click += new global::System.Windows.RoutedEventHandler(UncheckAllVisibility_Click);
                break;
            case 11:
                ((global::System.Windows.Controls.MenuItem)target).Click += new global::System.Windows.RoutedEventHandler(ExpandAllVisibilityByLinks_Click);
                break;
            case 12:
                ((global::System.Windows.Controls.MenuItem)target).Click += new global::System.Windows.RoutedEventHandler(CollapseAllVisibilityByLinks_Click);
                break;
            case 13:
                ((global::System.Windows.Controls.MenuItem)target).Click += new global::System.Windows.RoutedEventHandler(HideAndShowByOptionSet_Click);
                break;
            case 17:
                ((global::System.Windows.Controls.MenuItem)target).Click += new global::System.Windows.RoutedEventHandler(CheckAllVisibility_Click);
                break;
            case 18:
                ((global::System.Windows.Controls.MenuItem)target).Click += new global::System.Windows.RoutedEventHandler(UncheckAllVisibility_Click);
                break;
            case 19:
                ((global::System.Windows.Controls.MenuItem)target).Click += new global::System.Windows.RoutedEventHandler(ExpandAllVisibilityByViews_Click);
                break;
            case 20:
                ((global::System.Windows.Controls.MenuItem)target).Click += new global::System.Windows.RoutedEventHandler(CollapseAllVisibilityByViews_Click);
                break;
            case 21:
                ((global::System.Windows.Controls.MenuItem)target).Click += new global::System.Windows.RoutedEventHandler(HideAndShowByOptionSet_Click);
                break;
            // Buttons 25–29 run the option-set pass, reset, save, save and close, and close for
            // the visibility tabs.
            case 25:
                ((global::System.Windows.Controls.Primitives.ButtonBase)((global::System.Windows.Controls.Button)target)).Click += new global::System.Windows.RoutedEventHandler(HideAndShowByOptionSet_Click);
                break;
            case 26:
                ((global::System.Windows.Controls.Primitives.ButtonBase)((global::System.Windows.Controls.Button)target)).Click += new global::System.Windows.RoutedEventHandler(ResetLinkVisibility_Click);
                break;
            case 27:
                ((global::System.Windows.Controls.Primitives.ButtonBase)((global::System.Windows.Controls.Button)target)).Click += new global::System.Windows.RoutedEventHandler(SaveLinkVisibility_Click);
                break;
            case 28:
                ((global::System.Windows.Controls.Primitives.ButtonBase)((global::System.Windows.Controls.Button)target)).Click += new global::System.Windows.RoutedEventHandler(SaveAndCloseLinkVisibility_Click);
                break;
            case 29:
                ((global::System.Windows.Controls.Primitives.ButtonBase)((global::System.Windows.Controls.Button)target)).Click += new global::System.Windows.RoutedEventHandler(Close_Click);
                break;
            // An id with no case marks the content as loaded.
            default:
                _contentLoaded = true;
                break;
        }
    }

	/// <summary>
	/// Wires the checkboxes created from item templates. Ids 14–16 are the link, group and view
	/// rows of the by-link tree, and 22–24 the group, view and link rows of the by-view tree.
	/// </summary>
	[global::System.Diagnostics.DebuggerNonUserCode]
    [global::System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    [global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
    public void System_Windows_Markup_IStyleConnector_Connect(int connectionId, object target)
    {
        if (connectionId == 14)
            ((global::System.Windows.Controls.Primitives.ButtonBase)((global::System.Windows.Controls.CheckBox)target)).Click += new global::System.Windows.RoutedEventHandler(RevitLinkByLink_Click);
        if (connectionId == 15)
            ((global::System.Windows.Controls.Primitives.ButtonBase)((global::System.Windows.Controls.CheckBox)target)).Click += new global::System.Windows.RoutedEventHandler(ViewGroupByLink_Click);
        if (connectionId == 16)
            ((global::System.Windows.Controls.Primitives.ButtonBase)((global::System.Windows.Controls.CheckBox)target)).Click += new global::System.Windows.RoutedEventHandler(ViewByLink_Click);
        if (connectionId == 22)
            ((global::System.Windows.Controls.Primitives.ButtonBase)((global::System.Windows.Controls.CheckBox)target)).Click += new global::System.Windows.RoutedEventHandler(ViewGroupByView_Click);
        if (connectionId == 23)
            ((global::System.Windows.Controls.Primitives.ButtonBase)((global::System.Windows.Controls.CheckBox)target)).Click += new global::System.Windows.RoutedEventHandler(ViewByView_Click);
        if (connectionId == 24)
            ((global::System.Windows.Controls.Primitives.ButtonBase)((global::System.Windows.Controls.CheckBox)target)).Click += new global::System.Windows.RoutedEventHandler(RevitLinkByView_Click);
    }

	/// <summary>
	/// The explicit interface member passes the call straight to the public method above.
	/// </summary>
	void global::System.Windows.Markup.IStyleConnector.Connect(int connectionId, object target)
	{
		this.System_Windows_Markup_IStyleConnector_Connect(connectionId, target);
	}
}
