/*
 * Code-behind for a Revit window that manages the links of one host document. It lists Revit and
 * CAD links, repoints them to new locations (local find-and-replace, or cloud models found through
 * APS folders), reloads or unloads them, starts an edit session on one linked project, and handles
 * APS sign-in. It also keeps two mirrored checkbox trees for link visibility: link → view group →
 * view, and view group → view → link. Both trees are built from the document, kept in step by name
 * matching whenever a box is clicked, and written back as hide/unhide calls inside a transaction.
 * The selected tab of tcLinkVisibility decides which tree is the source, and the selected tab of
 * tcLinks decides which grid each command works on.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Views;
using GarbeRen.DataIsolation;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Services;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Revit.EditLinkedProject.Services;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated()]
    public partial class LinkManager : Window
    {
        /// <summary>
        /// The dependency properties are registered without metadata, so each starts at its type
        /// default: null for the collections and strings, false for the bools, and
        /// Visibility.Visible (enum value 0) for CloudVisibility until the constructor sets it.
        /// </summary>
        public static readonly DependencyProperty RevitLinksProperty = DependencyProperty.Register("RevitLinks", typeof(ObservableCollection<RevitLinkModel>), typeof(LinkManager));
        public static readonly DependencyProperty CADLinksProperty = DependencyProperty.Register("CADLinks", typeof(ObservableCollection<CADLinkModel>), typeof(LinkManager));
        public static readonly DependencyProperty RevitLinksVisibilityByLinkProperty = DependencyProperty.Register("RevitLinksVisibilityByLink", typeof(ObservableCollection<RevitLinkModel>), typeof(LinkManager));
        public static readonly DependencyProperty RevitLinksVisibilityByViewProperty = DependencyProperty.Register("RevitLinksVisibilityByView", typeof(ObservableCollection<ViewGroup>), typeof(LinkManager));
        public static readonly DependencyProperty IsRevitSelectedProperty = DependencyProperty.Register("IsRevitSelected", typeof(bool), typeof(LinkManager));
        public static readonly DependencyProperty CloudVisibilityProperty = DependencyProperty.Register("CloudVisibility", typeof(Visibility), typeof(LinkManager));
        public static readonly DependencyProperty APSHubsProperty = DependencyProperty.Register("APSHubs", typeof(List<APSHub>), typeof(LinkManager));
        public static readonly DependencyProperty AuthenticationButtonLabelProperty = DependencyProperty.Register("AuthenticationButtonLabel", typeof(string), typeof(LinkManager));
        public static readonly DependencyProperty APSUserInformationProperty = DependencyProperty.Register("APSUserInformation", typeof(string), typeof(LinkManager));
        public static readonly DependencyProperty LatestLSVProperty = DependencyProperty.Register("LatestLSV", typeof(bool), typeof(FindAndReplaceRevit));
        public static readonly DependencyProperty LocalFindReplaceTooltipProperty = DependencyProperty.Register("LocalFindReplaceTooltip", typeof(string), typeof(LinkManager));
        public static readonly DependencyProperty LocalPickNewFolderTooltipProperty = DependencyProperty.Register("LocalPickNewFolderTooltip", typeof(string), typeof(LinkManager));

        /// <summary>
        /// Source of the Revit link grid. RefreshRevitLinks replaces the whole collection instead
        /// of editing it, so after every repath, reload or unload the bindings receive a new list
        /// read fresh from the document.
        /// </summary>
        public ObservableCollection<RevitLinkModel> RevitLinks
        {
            get
            {
                return (ObservableCollection<RevitLinkModel>)GetValue(LinkManager.RevitLinksProperty);
            }

            set
            {
                SetValue(LinkManager.RevitLinksProperty, value);
            }
        }

        public ObservableCollection<CADLinkModel> CADLinks
        {
            get
            {
                return (ObservableCollection<CADLinkModel>)GetValue(LinkManager.CADLinksProperty);
            }

            set
            {
                SetValue(LinkManager.CADLinksProperty, value);
            }
        }

        /// <summary>
        /// Root of the by-link tree. Every RevitLinkModel here owns its own ViewGroup and ViewModel
        /// copies, built in RefreshLinksVisibilityByLink, so checking a view under one link never
        /// touches the same view under another link.
        /// </summary>
        public ObservableCollection<RevitLinkModel> RevitLinksVisibilityByLink
        {
            get
            {
                return (ObservableCollection<RevitLinkModel>)GetValue(LinkManager.RevitLinksVisibilityByLinkProperty);
            }

            set
            {
                SetValue(LinkManager.RevitLinksVisibilityByLinkProperty, value);
            }
        }

        /// <summary>
        /// Root of the by-view tree. It shares no objects with RevitLinksVisibilityByLink. The two
        /// trees are kept equal only by matching group, view and link names in
        /// UpdateVisibilityByView and UpdateVisibilityByLink.
        /// </summary>
        public ObservableCollection<ViewGroup> RevitLinksVisibilityByView
        {
            get
            {
                return (ObservableCollection<ViewGroup>)GetValue(LinkManager.RevitLinksVisibilityByViewProperty);
            }

            set
            {
                SetValue(LinkManager.RevitLinksVisibilityByViewProperty, value);
            }
        }

        public bool IsRevitSelected
        {
            get
            {
                return Conversions.ToBoolean(GetValue(LinkManager.IsRevitSelectedProperty));
            }

            // The tooltips change only when this CLR setter runs. A binding or SetValue call that
            // writes IsRevitSelectedProperty directly skips the wrapper and leaves the tooltips as
            // they were. UnloadLinksCommand_CanExecute sets this to true on the CAD tab (index 1)
            // and to false on the Revit tab (index 0).
            set
            {
                SetValue(LinkManager.IsRevitSelectedProperty, value);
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
                return (Visibility)GetValue(LinkManager.CloudVisibilityProperty);
            }

            set
            {
                SetValue(LinkManager.CloudVisibilityProperty, value);
            }
        }

        public List<APSHub> APSHubs
        {
            get
            {
                return (List<APSHub>)GetValue(LinkManager.APSHubsProperty);
            }

            set
            {
                SetValue(LinkManager.APSHubsProperty, value);
            }
        }

        public string AuthenticationButtonLabel
        {
            get
            {
                return Conversions.ToString(GetValue(LinkManager.AuthenticationButtonLabelProperty));
            }

            set
            {
                SetValue(LinkManager.AuthenticationButtonLabelProperty, value);
            }
        }

        public string APSUserInformation
        {
            get
            {
                return Conversions.ToString(GetValue(LinkManager.APSUserInformationProperty));
            }

            set
            {
                SetValue(LinkManager.APSUserInformationProperty, value);
            }
        }

        /// <summary>
        /// When true, GetAPSItemLink chooses the newest matching version instead of an exact name
        /// match, and ReloadLinksCommand_Execute repoints each Revit link through APS instead of
        /// calling a plain Reload.
        /// </summary>
        public bool LatestLSV
        {
            get
            {
                return Conversions.ToBoolean(GetValue(LinkManager.LatestLSVProperty));
            }

            set
            {
                SetValue(LinkManager.LatestLSVProperty, value);
            }
        }

        public string LocalFindReplaceTooltip
        {
            get
            {
                return Conversions.ToString(GetValue(LinkManager.LocalFindReplaceTooltipProperty));
            }

            set
            {
                SetValue(LinkManager.LocalFindReplaceTooltipProperty, value);
            }
        }

        public string LocalPickNewFolderTooltip
        {
            get
            {
                return Conversions.ToString(GetValue(LinkManager.LocalPickNewFolderTooltipProperty));
            }

            set
            {
                SetValue(LinkManager.LocalPickNewFolderTooltipProperty, value);
            }
        }

        /// <summary>
        /// Toggles LatestLSV and returns its new value. For example, false becomes true and true is
        /// returned; true becomes false and GetLSVStatusRet, still false, is returned.
        /// </summary>
        public bool GetLSVStatus()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            bool GetLSVStatusRet = default;
            if (!LatestLSV) // checkbox checked
            {
                LatestLSV = true;
                return true;
            }

            LatestLSV = false;
            return GetLSVStatusRet;
        }

        /// <summary>
        /// The return value is discarded. Each raised change simply flips LatestLSV once more
        /// through GetLSVStatus.
        /// </summary>
        private void LatestLSV_Changed(object sender, RoutedEventArgs e)
        {
            GetLSVStatus();
        }

        /// <summary>
        /// Public entry point for refreshing the sign-in button text from APSTools.
        /// LoginLogout_CanExecute also calls it, so the label is re-read every time WPF requeries
        /// that command.
        /// </summary>
        public void SetAuthenticationButtonLabel()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            PrivateSetAuthenticationButtonLabel();
        }

        private void PrivateSetAuthenticationButtonLabel()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            AuthenticationButtonLabel = APSTools.GetAuthenticationButtonLabel();
        }

        /// <summary>
        /// Fills APSUserInformation from APSTools. It runs at construction for a non-cloud
        /// document, after every login or logout, and on every requery of LoginLogoutCommand.
        /// </summary>
        public void SetUserInformation()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            PrivateSetSetUserInformation();
        }

        private void PrivateSetSetUserInformation()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            APSUserInformation = APSTools.GetUserInformation();
        }

        /// <summary>
        /// Set by the code that opens this window. Window_Closed calls Dispose on it, so it must be
        /// assigned before the window can close.
        /// </summary>
        public ExternalEvent exEvent;
        public LinkManagerHandler handler;
        private Document doc;
        private UIApplication uiApp;
        private string hubName;
        private const string ACCDocsName = @"ACCDocs\";
        private string tmp;

        /// <summary>
        /// InitializeComponent runs first so the named controls exist before any property is set.
        /// The link grids, both visibility trees and the sign-in labels are filled here only in the
        /// non-cloud branch; a cloud document just gets CloudVisibility set to Visible. DataContext
        /// is assigned last, so the bindings read properties that are already filled.
        /// </summary>
        public LinkManager(Document _doc, UIApplication _uiApp)
        {
            tmp = "Find and Replace any portion of selected link paths. Not available for cloud path links.";
            InitializeComponent();
            doc = _doc;
            uiApp = _uiApp;
            if (doc.IsModelInCloud)
            {
                CloudVisibility = Visibility.Visible;
            }
            else
            {
                CloudVisibility = Visibility.Collapsed;
                SetUserInformation();
                SetAuthenticationButtonLabel();
                RefreshAllPaths();
                RefreshAllVisibility();
            }

            DataContext = this;
        }

        /// <summary>
        /// By the time Click fires, the two-way bound IsChecked already holds the new state.
        /// Pushing rlm.IsChecked down to every group and view of this link keeps the children
        /// consistent before EvalAllRevitLinksVisibility copies them across and recomputes the
        /// parents.
        /// </summary>
        private void RevitLinkByLink_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            var cb = (CheckBox)sender;
            var rlm = (RevitLinkModel)cb.DataContext;
            foreach (ViewGroup viewGroup in rlm.ViewGroups)
            {
                viewGroup.IsChecked = rlm.IsChecked;
                foreach (ViewModel view in viewGroup.Views)
                    view.IsChecked = rlm.IsChecked;
            }

            EvalAllRevitLinksVisibility();
        }

        /// <summary>
        /// Cascades the group's new state to its views in the by-link tree only. The matching
        /// entries in the by-view tree are updated by EvalAllRevitLinksVisibility.
        /// </summary>
        private void ViewGroupByLink_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            var cb = (CheckBox)sender;
            var vg = (ViewGroup)cb.DataContext;
            foreach (ViewModel view in vg.Views)
                view.IsChecked = vg.IsChecked;
            EvalAllRevitLinksVisibility();
        }

        /// <summary>
        /// A leaf view box needs no cascade. Re-evaluating is enough to sync the other tree and to
        /// flip the parent group and link boxes when this was the last unchecked view or the first
        /// one to be unchecked.
        /// </summary>
        private void ViewByLink_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            EvalAllRevitLinksVisibility();
        }

        /// <summary>
        /// In the by-view tree a group checkbox cascades two levels down: each view and each link
        /// copy under it. vg.IsChecked.Value assumes the group box is never left in the null
        /// (indeterminate) state.
        /// </summary>
        private void ViewGroupByView_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            var cb = (CheckBox)sender;
            var vg = (ViewGroup)cb.DataContext;
            foreach (ViewModel view in vg.Views)
            {
                view.IsChecked = vg.IsChecked;
                foreach (RevitLinkModel revitLink in view.RevitLinks)
                    revitLink.IsChecked = vg.IsChecked.Value;
            }

            EvalAllRevitLinksVisibility();
        }

        /// <summary>
        /// Sets every link copy under this view to the view's state, then re-evaluates so the
        /// by-link tree and the parent group follow.
        /// </summary>
        private void ViewByView_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            var cb = (CheckBox)sender;
            var vm = (ViewModel)cb.DataContext;
            foreach (RevitLinkModel revitLink in vm.RevitLinks)
                revitLink.IsChecked = vm.IsChecked.Value;
            EvalAllRevitLinksVisibility();
        }

        private void RevitLinkByView_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            EvalAllRevitLinksVisibility();
        }

        /// <summary>
        /// Copies leaf states from the by-link tree into the by-view tree. A by-view link entry
        /// takes vm.IsChecked when its group name, view name and link type name all equal the
        /// by-link ones after ToLower; CompareString with false is a binary compare, so the match
        /// is case-insensitive only because of ToLower. Example: under link "Arch.rvt", group
        /// "Plans", view "Level 1" unchecked → in the by-view tree, group "plans", view "LEVEL 1",
        /// entry "arch.rvt" becomes unchecked. Only leaf entries are written; parent boxes are left
        /// to EvalAllRevitLinksVisibility.
        /// </summary>
        private void UpdateVisibilityByView()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            // To improve performance, crossed data contexts algorithm is
            // replaced into nested loop algorithm which checks indirectly
            // through xaml check box data binding.
            foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
            {
                foreach (ViewGroup vg in rlm.ViewGroups)
                {
                    foreach (ViewModel vm in vg.Views)
                    {
                        foreach (ViewGroup vgTmp in RevitLinksVisibilityByView)
                        {
                            if (Operators.CompareString(vgTmp.Name.ToLower(), vg.Name.ToLower(), false) == 0)
                            {
                                foreach (ViewModel vmTmp in vgTmp.Views)
                                {
                                    // Views that share a name inside one group all match one
                                    // another, so the last one visited decides the value for each
                                    // of them.
                                    if (Operators.CompareString(vmTmp.View.Name.ToLower(), vm.View.Name.ToLower(), false) == 0)
                                    {
                                        foreach (RevitLinkModel rlmTmp in vmTmp.RevitLinks)
                                        {
                                            if (Operators.CompareString(rlmTmp.RevitLinkType.Name.ToLower(), rlm.RevitLinkType.Name.ToLower(), false) == 0)
                                                rlmTmp.IsChecked = vm.IsChecked.Value;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Reverse direction of UpdateVisibilityByView: a view under a link in the by-link tree
        /// takes the IsChecked of the link entry with the same link type, group and view names
        /// (compared after ToLower) in the by-view tree.
        /// </summary>
        private void UpdateVisibilityByLink()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            // To improve performance, crossed data contexts algorithm is
            // replaced into nested loop algorithm which checks indirectly
            // through xaml check box data binding.
            foreach (ViewGroup vg in RevitLinksVisibilityByView)
            {
                foreach (ViewModel vm in vg.Views)
                {
                    foreach (RevitLinkModel rlm in vm.RevitLinks)
                    {
                        foreach (RevitLinkModel rlmTmp in RevitLinksVisibilityByLink)
                        {
                            if (Operators.CompareString(rlmTmp.RevitLinkType.Name.ToLower(), rlm.RevitLinkType.Name.ToLower(), false) == 0)
                            {
                                foreach (ViewGroup vgTmp in rlmTmp.ViewGroups)
                                {
                                    if (Operators.CompareString(vgTmp.Name.ToLower(), vg.Name.ToLower(), false) == 0)
                                    {
                                        foreach (ViewModel vmTmp in vgTmp.Views)
                                        {
                                            if (Operators.CompareString(vmTmp.View.Name.ToLower(), vm.View.Name.ToLower(), false) == 0)
                                                vmTmp.IsChecked = rlm.IsChecked;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Tab index 0 of tcLinkVisibility treats the by-link tree as the source and index 1 the
        /// by-view tree; any other index skips syncing. After the leaf states are synced, every
        /// parent box in both trees is recomputed from its children, so the parent values never
        /// drive the leaves here.
        /// </summary>
        private void EvalAllRevitLinksVisibility()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            if (tcLinkVisibility.SelectedIndex == 0)
                UpdateVisibilityByView();
            else if (tcLinkVisibility.SelectedIndex == 1)
                UpdateVisibilityByLink();
            // A by-link group is checked only when none of its views is explicitly false, and a
            // link only when all of its groups are checked. A group with no views, or a link with
            // no groups, ends up checked.
            foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
            {
                bool rlmTmp = true;
                foreach (ViewGroup vg in rlm.ViewGroups)
                {
                    bool vgTmp = true;
                    foreach (ViewModel vm in vg.Views)
                    {
                        bool? ret = vm.IsChecked;
                        // Negating a bool? keeps null as null, so GetValueOrDefault is true only
                        // when IsChecked is false. Trace: true → false → kept; null → null → kept;
                        // false → true → group unchecked. A view left null therefore counts as
                        // visible here.
                        bool? notChecked = ret.HasValue ? new bool?(!ret.GetValueOrDefault()) : null;
                        ret = notChecked;
                        if (ret.GetValueOrDefault())
                        {
                            vgTmp = false;
                            break;
                        }
                    }
                    if (vgTmp)
                        vg.IsChecked = new bool?(true);
                    else
                    {
                        rlmTmp = false;
                        vg.IsChecked = new bool?(false);
                    }
                }
                // Example: groups A (views true, false) and B (view true) give A false and B true,
                // so the link is set to false.
                if (rlmTmp)
                    rlm.IsChecked = true;
                else
                    rlm.IsChecked = false;
            }
            // Same rule for the by-view tree: a view is checked only when every link entry under
            // it is checked, and a group only when all of its views are. A view with no link
            // entries counts as checked.
            foreach (ViewGroup vg in RevitLinksVisibilityByView)
            {
                bool vgTmp = true;
                foreach (ViewModel vm in vg.Views)
                {
                    bool vmTmp = true;
                    foreach (RevitLinkModel rlm in vm.RevitLinks)
                    {
                        if (!rlm.IsChecked)
                        {
                            vmTmp = false;
                            break;
                        }
                    }
                    if (vmTmp)
                        vm.IsChecked = new bool?(true);
                    else
                    {
                        vgTmp = false;
                        vm.IsChecked = new bool?(false);
                    }
                }
                if (vgTmp)
                    vg.IsChecked = new bool?(true);
                else
                    vg.IsChecked = new bool?(false);
            }
        }

        private void CheckAllVisibility_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            CheckAllVisibility(true);
        }

        private void UncheckAllVisibility_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            CheckAllVisibility(false);
        }

        /// <summary>
        /// Writes every level of both trees directly. Because parents and children all get the same
        /// value, the trees are already consistent and no EvalAllRevitLinksVisibility call is
        /// needed.
        /// </summary>
        private void CheckAllVisibility(bool chk)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
            {
                rlm.IsChecked = chk;
                foreach (ViewGroup vg in rlm.ViewGroups)
                {
                    vg.IsChecked = new bool?(chk);
                    foreach (ViewModel vm in vg.Views)
                        vm.IsChecked = new bool?(chk);
                }
            }

            foreach (ViewGroup vg in RevitLinksVisibilityByView)
            {
                vg.IsChecked = new bool?(chk);
                foreach (ViewModel vm in vg.Views)
                {
                    vm.IsChecked = new bool?(chk);
                    foreach (RevitLinkModel rlm in vm.RevitLinks)
                        rlm.IsChecked = chk;
                }
            }
        }

        /// <summary>
        /// Sets each view under each link from option-set codes. A view without a code is hidden
        /// when the link has a code and left untouched when neither has one. A view whose code
        /// equals the link's code (ignoring case) is shown only when it contains no ImportInstance.
        /// A view with any other code is hidden.
        /// </summary>
        private void HideAndShowByOptionSet_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
            {
                foreach (ViewGroup vg in rlm.ViewGroups)
                {
                    foreach (ViewModel vm in vg.Views)
                    {
                        if (string.IsNullOrEmpty(vm.OptSetCode))
                        {
                            if (!string.IsNullOrEmpty(rlm.OptionSet.Code))
                                vm.IsChecked = new bool?(false);
                        }
                        else if (Operators.CompareString(vm.OptSetCode.ToLower(), rlm.OptionSet.Code.ToLower(), false) == 0)
                        {
                            // The collector is scoped to the view, so only ImportInstance elements
                            // visible in that view are counted. Count() < 1 means there are none,
                            // and in that case the link is shown.
                            var cl = new FilteredElementCollector(doc, vm.View.Id);
                            cl.OfClass(typeof(ImportInstance));
                            if (cl.Count() < 1)
                                vm.IsChecked = new bool?(true);
                            else
                            {
                                vm.IsChecked = new bool?(false);
                            }
                        }
                        else
                        {
                            vm.IsChecked = new bool?(false);
                        }
                    }
                }
            }
            // This brings the by-view tree up to date with the option-set choices first. If tab
            // index 1 is selected, EvalAllRevitLinksVisibility then copies the by-view tree back
            // into the by-link tree, and without this call it would overwrite the new choices with
            // the old state.
            UpdateVisibilityByView();
            EvalAllRevitLinksVisibility();
        }

        /// <summary>
        /// Rebuilds both trees from the document, which discards any checkbox edits that were not
        /// saved.
        /// </summary>
        private void ResetLinkVisibility_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            RefreshAllVisibility();
        }

        private void SaveLinkVisibility_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            SaveLinkVisibility();
            MessageBox.Show("Revit Link Visiblity changes saved.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Asterisk);
        }

        /// <summary>
        /// Saves inside SaveLinkVisibility's own transaction and then closes the window.
        /// Window_Closed then disposes exEvent.
        /// </summary>
        private void SaveAndCloseLinkVisibility_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            SaveLinkVisibility();
            Close();
        }

        /// <summary>
        /// All hide and unhide calls go into one transaction. Only views where CanBeHidden is true
        /// are touched, and a call is made only when the stored state differs from the checkbox, so
        /// unchanged links produce no API calls. The source tree follows the tcLinkVisibility tab,
        /// just as in EvalAllRevitLinksVisibility; any other index commits an empty transaction.
        /// </summary>
        private void SaveLinkVisibility()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            using (Transaction t = new Transaction(doc, "Save Revit Link Visiblity"))
            {
                t.Start();
                if (tcLinkVisibility.SelectedIndex == 0)
                {
                    foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
                    {
                        foreach (ViewGroup vg in rlm.ViewGroups)
                        {
                            foreach (ViewModel vm in vg.Views)
                            {
                                if (rlm.RevitLinkType.CanBeHidden(vm.View))
                                {
                                    // GetValueOrDefault maps a null box to false, so here a null
                                    // view box hides the link, while EvalAllRevitLinksVisibility
                                    // counts null as checked.
                                    if (vm.IsChecked.GetValueOrDefault())
                                    {
                                        if (rlm.RevitLinkType.IsHidden(vm.View))
                                        {
                                            // The link type's id is hidden or unhidden in the
                                            // view, not an individual RevitLinkInstance.
                                            var temp = new List<ElementId>();
                                            temp.Add(rlm.RevitLinkType.Id);
                                            vm.View.UnhideElements(temp);
                                        }
                                    }
                                    else if (!rlm.RevitLinkType.IsHidden(vm.View))
                                    {
                                        var temp = new List<ElementId>();
                                        temp.Add(rlm.RevitLinkType.Id);
                                        vm.View.HideElements(temp);
                                    }
                                }
                            }
                        }
                    }
                }
                else if (tcLinkVisibility.SelectedIndex == 1)
                {
                    // By-view branch: the per-view link entry's bool IsChecked decides, with the
                    // same rule that only a change of state leads to a call.
                    foreach (ViewGroup vg in RevitLinksVisibilityByView)
                    {
                        foreach (ViewModel vm in vg.Views)
                        {
                            foreach (RevitLinkModel rlm in vm.RevitLinks)
                            {
                                if (rlm.RevitLinkType.CanBeHidden(vm.View))
                                {
                                    if (rlm.IsChecked)
                                    {
                                        if (rlm.RevitLinkType.IsHidden(vm.View))
                                        {
                                            var temp = new List<ElementId>();
                                            temp.Add(rlm.RevitLinkType.Id);
                                            vm.View.UnhideElements(temp);
                                        }
                                    }
                                    else if (!rlm.RevitLinkType.IsHidden(vm.View))
                                    {
                                        var temp = new List<ElementId>();
                                        temp.Add(rlm.RevitLinkType.Id);
                                        vm.View.HideElements(temp);
                                    }
                                }
                            }
                        }
                    }
                }

                t.Commit();
            }
        }

        private void ExpandAllVisibilityByLinks_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            ExpandAllVisibilityByLinks(true);
        }

        private void CollapseAllVisibilityByLinks_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            ExpandAllVisibilityByLinks(false);
        }

        /// <summary>
        /// Expanding by link covers the link rows and their group rows. View rows are leaves in
        /// this tree and have nothing to expand.
        /// </summary>
        private void ExpandAllVisibilityByLinks(bool exp)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
            {
                rlm.IsExpanded = exp;
                foreach (ViewGroup vg in rlm.ViewGroups)
                    vg.IsExpanded = exp;
            }
        }

        private void ExpandAllVisibilityByViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            ExpandAllVisibilityByViews(true);
        }

        private void CollapseAllVisibilityByViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            ExpandAllVisibilityByViews(false);
        }

        /// <summary>
        /// In the by-view tree the views hold link entries, so both the group and view levels get
        /// the flag.
        /// </summary>
        private void ExpandAllVisibilityByViews(bool exp)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            foreach (ViewGroup vg in RevitLinksVisibilityByView)
            {
                vg.IsExpanded = exp;
                foreach (ViewModel vm in vg.Views)
                    vm.IsExpanded = exp;
            }
        }

        /// <summary>
        /// Reloads only the two path grids from the document; the visibility trees are not rebuilt.
        /// </summary>
        public void RefreshAllPaths()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            RefreshCADLinks();
            RefreshRevitLinks();
        }

        private void RefreshRevitLinks()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            RevitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(doc));
        }

        /// <summary>
        /// Order matters: both trees are rebuilt from the document's hidden states first, and only
        /// then does EvalAllRevitLinksVisibility derive the group and link boxes from those leaves.
        /// </summary>
        public void RefreshAllVisibility()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            RefreshLinksVisibilityByLink();
            RefreshLinksVisibilityByView();
            EvalAllRevitLinksVisibility();
        }

        /// <summary>
        /// Builds the by-link tree. Views are grouped by ViewGroup name, the groups get their views
        /// sorted by name, and then each link (sorted by type name) receives fresh copies of the
        /// groups that hold only the views where the link can be hidden. A copy is checked when the
        /// link is not hidden in that view. Groups left with no views are dropped for that link.
        /// </summary>
        private void RefreshLinksVisibilityByLink()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            // Option-set codes are read from each view's extensible-storage entity of this schema
            // and later drive HideAndShowByOptionSet.
            var mSetSchema = SchemaProvider.MasterSetDataSchema();

            RevitLinksVisibilityByLink = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(doc).OrderBy(rlmTmp => rlmTmp.RevitLinkType.Name));

            var cViews = new FilteredElementCollector(doc);
            List<Element> allViews = cViews.OfClass(typeof(View)).WhereElementIsNotElementType().ToList();
            var tmpViewGroups = new List<ViewGroup>();
            foreach (Element element in allViews)
            {
                var view = (View)element;
                // Templates, the listed non-model view types and schedules are left out of both
                // trees. The same filter appears in RefreshLinksVisibilityByView, so the two trees
                // see the same set of views.
                if (view.IsTemplate || view.ViewType == ViewType.ColumnSchedule || view.ViewType == ViewType.CostReport || view.ViewType == ViewType.DraftingView || view.ViewType == ViewType.DrawingSheet || view.ViewType == ViewType.Internal || view.ViewType == ViewType.Legend || view.ViewType == ViewType.LoadsReport || view.ViewType == ViewType.PanelSchedule || view.ViewType == ViewType.PresureLossReport || view.ViewType == ViewType.Report)
                    continue;
                if (view.ViewType == ViewType.Schedule)
                    continue;
                var vg = new ViewGroup(view);
                // Views whose ViewGroup name is empty are skipped entirely, so they appear in
                // neither tree.
                if (string.IsNullOrEmpty(vg.Name)) continue;

                // Groups are merged by name ignoring case; the first group seen keeps its object
                // and its spelling. Group order follows the collector's element order, while views
                // inside a group are sorted only afterwards.
                var sss = tmpViewGroups.Where(vgTmp => Operators.CompareString(vgTmp.Name.ToLower(), vg.Name.ToLower(), false) == 0);
                if (sss.Count() < 1)
                    tmpViewGroups.Add(vg);
                else
                    vg = sss.ElementAtOrDefault(0);

                var vm = new ViewModel(view);
                var dao = ElementDaoFactory.Create(view);
                var mSetEnt = dao.GetEntity(mSetSchema);
                // When the view has no valid entity of the schema, OptSetCode keeps its default,
                // which HideAndShowByOptionSet treats as "no code".
                if (mSetEnt.IsValid())
                    vm.OptSetCode = mSetEnt.Get<string>("OptionSetCode");
                vg.Views.Add(vm);
            }
            foreach (var vg in tmpViewGroups)
                vg.Views = new ObservableCollection<ViewModel>(vg.Views.OrderBy(vmTmp => vmTmp.View.Name).ToList());
            foreach (RevitLinkModel rlm in RevitLinksVisibilityByLink)
            {
                var vgs = new List<ViewGroup>();
                foreach (var vg in tmpViewGroups)
                {
                    var newvg = new ViewGroup(vg.Name);
                    newvg.IsExpanded = false;
                    foreach (ViewModel view in vg.Views)
                    {
                        // A new ViewModel for each link, so every link's checkbox for the same
                        // view is its own object. The option-set code is copied so that
                        // HideAndShowByOptionSet can read it per link.
                        var viewTemp = new ViewModel(view.View);
                        viewTemp.OptSetCode = view.OptSetCode;
                        if (rlm.RevitLinkType.CanBeHidden(viewTemp.View))
                        {
                            if (!rlm.RevitLinkType.IsHidden(viewTemp.View))
                                viewTemp.IsChecked = true;
                            newvg.Views.Add(viewTemp);
                        }
                    }
                    if (newvg.Views.Count > 0)
                        vgs.Add(newvg);
                }
                rlm.ViewGroups = new ObservableCollection<ViewGroup>(vgs);
            }
        }

        /// <summary>
        /// Builds the by-view tree with the same view filter and grouping. Each kept view gets a
        /// fresh RevitLinkModel for every link (in type-name order) that can be hidden in it,
        /// checked when not hidden. Unlike the by-link tree, views and groups with no link entries
        /// are kept.
        /// </summary>
        private void RefreshLinksVisibilityByView()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            var mSetSchema = SchemaProvider.MasterSetDataSchema();

            List<RevitLinkModel> allRvtLinks = ProjectTools.GetRevitLinks(doc).OrderBy(rlmTmp => rlmTmp.RevitLinkType.Name).ToList();
            var cViews = new FilteredElementCollector(doc);
            List<Element> allViews = cViews.OfClass(typeof(View)).WhereElementIsNotElementType().ToList();
            var tmpViewGroups = new List<ViewGroup>();
            foreach (Element element in allViews)
            {
                var view = (View)element;
                if (view.IsTemplate || view.ViewType == ViewType.ColumnSchedule || view.ViewType == ViewType.CostReport || view.ViewType == ViewType.DraftingView || view.ViewType == ViewType.DrawingSheet || view.ViewType == ViewType.Internal || view.ViewType == ViewType.Legend || view.ViewType == ViewType.LoadsReport || view.ViewType == ViewType.PanelSchedule || view.ViewType == ViewType.PresureLossReport || view.ViewType == ViewType.Report)
                    continue;
                if (view.ViewType == ViewType.Schedule)
                    continue;
                var vg = new ViewGroup(view);
                // Collapsing is set before the merge check. When the name already exists, this
                // object is discarded and the group seen first is reused.
                vg.IsExpanded = false;
                if (string.IsNullOrEmpty(vg.Name)) continue;

                var sss = tmpViewGroups.Where(vgTmp => Operators.CompareString(vgTmp.Name.ToLower(), vg.Name.ToLower(), false) == 0);
                if (sss.Count() < 1)
                    tmpViewGroups.Add(vg);
                else
                    vg = sss.ElementAtOrDefault(0);

                var vm = new ViewModel(view);
                var dao = ElementDaoFactory.Create(view);
                var mSetEnt = dao.GetEntity(mSetSchema);

                if (mSetEnt.IsValid())
                    vm.OptSetCode = mSetEnt.Get<string>("OptionSetCode");
                foreach (RevitLinkModel rlm in allRvtLinks)
                {
                    if (rlm.RevitLinkType.CanBeHidden(vm.View))
                    {
                        // A separate RevitLinkModel per view keeps each checkbox independent,
                        // mirroring the copies made for the by-link tree.
                        var rlmTmp = new RevitLinkModel(rlm.RevitLinkType, rlm.OptionSet, doc);
                        if (!rlmTmp.RevitLinkType.IsHidden(vm.View)) rlmTmp.IsChecked = true;
                        vm.RevitLinks.Add(rlmTmp);
                    }
                }
                vg.Views.Add(vm);
            }
            foreach (var vg in tmpViewGroups)
                vg.Views = new ObservableCollection<ViewModel>(vg.Views.OrderBy(vmTmp => vmTmp.View.Name).ToList());
            RevitLinksVisibilityByView = new ObservableCollection<ViewGroup>(tmpViewGroups);
        }

        private void RefreshCADLinks()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            CADLinks = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(doc));
        }

        private void Close_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            Close();
        }

        /// <summary>
        /// Writes a plain-text report and opens it. For a cloud document the file goes into the
        /// folder of the path from GarbeRenDefaults.GetGarbeRenXML; otherwise it goes beside the
        /// saved host file.
        /// </summary>
        private void ShowErrorReport(string Header, int NumSelected, int NumUpdated, List<string> ReportMessages)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            FileInfo fInfo;
            string ErrorFilePath;
            if (doc.IsModelInCloud)
            {
                string GarbeRenXMLPath = GarbeRenDefaults.GetGarbeRenXML(doc);
                string CloudProjParentDir = GarbeRenXMLPath;
                int index = CloudProjParentDir.LastIndexOf(ACCDocsName);
                if (index >= 0)
                {
                    CloudProjParentDir = CloudProjParentDir.Substring(0, index);
                }
                fInfo = new FileInfo(GarbeRenXMLPath);
            }
            else
            {
                fInfo = new FileInfo(doc.PathName);
            }

            // The file name is fixed, so every run replaces the previous report in that folder.
            ErrorFilePath = fInfo.DirectoryName + @"\Repath Link Errors.txt";
            try
            {
                if (File.Exists(ErrorFilePath))
                    File.Delete(ErrorFilePath);
                using (StreamWriter sw = File.CreateText(ErrorFilePath))
                {
                    sw.WriteLine("User = " + Environment.UserName);
                    sw.WriteLine("Date = " + DateTime.Now.ToString("M-dd-yy HH-mm-ss"));
                    sw.WriteLine(Header);
                    // Summary line, for example "2 of 3 link paths updated.", followed by a blank
                    // line and one line per collected report message.
                    sw.WriteLine(Conversions.ToString(NumUpdated) + " of " + Conversions.ToString(NumSelected) + " link paths updated.");
                    sw.WriteLine();
                    foreach (string str in ReportMessages)
                        sw.WriteLine(str);
                }

                // Opens the finished file with its default handler after the writer is disposed,
                // so the content is flushed first.
                BackwardCompatibleFactory.ProcessStart(ErrorFilePath);
            }
            catch (Exception ex)
            {
                // A failure to write or open the report is shown in an error dialog and logged,
                // and is not rethrown to the command that called this.
                ProjectData.SetProjectError(ex);
                Exception e = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("showing the error report");
                Logger.LogError($"ShowErrorReport", e);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Chooses the APS item a Revit link should point to, given the link type name and the
        /// items of one folder. Only APSRevitCloudModel items take part. Without LatestLSV the
        /// choice is the first item whose NameWithoutExtension equals the name minus ".rvt"
        /// (case-sensitive). With LatestLSV, name-containment matches are sorted by
        /// APSTools.GetSortKeyForVersion and the last one is taken. The result is null when nothing
        /// matches.
        /// </summary>
        public APSItem GetAPSItemLink(string linkName, List<APSItem> items)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            APSItem itm = null;
            var baseItems = items.Where(x => x is APSRevitCloudModel).ToList();
            if (LatestLSV)
            {
                try
                {
                    // This is the same List instance as baseItems, so RemoveAll below also shrinks
                    // baseItems, including for the fallback in the catch.
                    var newfilteredresults = baseItems;
                    // Example: linkName "Arch-lsV3.rvt" is cut at the last "-lsV" to "Arch", so
                    // items "Arch-lsV1" and "Arch-lsV4" stay and "Struct" is removed. A name
                    // containing "lsV" without "-lsV" is used as it stands.
                    if (linkName.Contains("lsV"))
                    {
                        string basePubGUID = linkName;
                        int cutoff = basePubGUID.LastIndexOf("-lsV");
                        if (cutoff >= 0)
                            basePubGUID = basePubGUID.Substring(0, cutoff);
                        newfilteredresults.RemoveAll(x => !x.Name.Contains(basePubGUID));
                    }
                    else
                        newfilteredresults.RemoveAll(x => !x.Name.Contains(linkName.Replace(".rvt", "")));
                    // The item with the greatest version sort key comes last after ordering, and
                    // LastOrDefault gives null when the filter left nothing.
                    newfilteredresults = newfilteredresults.OrderBy(x => APSTools.GetSortKeyForVersion(x.NameWithoutExtension)).ToList();
                    itm = newfilteredresults.LastOrDefault();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    // If the version path throws, the result falls back to the exact-name rule
                    // used when LatestLSV is off.
                    itm = baseItems.Where(x => Operators.CompareString(x.NameWithoutExtension, linkName.Replace(".rvt", ""), false) == 0).FirstOrDefault();
                    ProjectData.ClearProjectError();
                }
            }
            else
            {
                itm = baseItems.Where(x => Operators.CompareString(x.NameWithoutExtension, linkName.Replace(".rvt", ""), false) == 0).FirstOrDefault();
            }
            return itm;
        }

        /// <summary>
        /// Asks SettingTools whether the tool may run on this document. Index 0 of the late-bound
        /// result is compared with false; on a match, index 1 is shown as the message text and
        /// false is returned, which makes the calling command stop.
        /// </summary>
        private bool IsCloudModelSafeToProceed()
        {
            var rn = SettingTools.IsGarbeRenAvailableForCloudModel(doc);
            if (Operators.ConditionalCompareObjectEqual(NewLateBinding.LateIndexGet(rn, new object[1]
            {
                0
            }, null), false, false))
            {
                MessageBox.Show(Conversions.ToString(NewLateBinding.LateIndexGet(rn, new object[1]
                {
                    1
                }, null)), "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Each read returns a new RelayCommand, so no command state survives between reads.
        /// </summary>
        public ICommand LoginLogoutCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(obj => LoginLogout_Execute()), LoginLogout_CanExecute);
            }
        }
        /// <summary>
        /// Always enabled. It refreshes the button label and user text as a side effect each time
        /// WPF asks whether the command can run.
        /// </summary>
        private bool LoginLogout_CanExecute(object obj)
        {
            SetAuthenticationButtonLabel();
            SetUserInformation();
            return true;
        }

        /// <summary>
        /// Acts as a toggle: with no signed-in OAuthHandler.User it starts authorization; otherwise
        /// it disables the current token and clears the user. Only the user text is refreshed here;
        /// the button label catches up on the next CanExecute query.
        /// </summary>
        private void LoginLogout_Execute()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            var oa = new OAuthHandler();
            if (OAuthHandler.User == null)
            {
                oa.Authorize();
            }
            else
            {
                var th = new TokenHandler();
                th.DisableToken();
                OAuthHandler.User = null;
            }
            SetUserInformation();

        }

        public ICommand FindReplaceCloudLinksCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(obj => FindReplaceCloudLinksCommand_Execute((GlobalParameterOptCond)obj)), FindReplaceCloudLinksCommand_CanExecute);
            }
        }

        /// <summary>
        /// Enabled only on the Revit tab, with at least one selected row, a current APS token and a
        /// cloud-hosted host document. The CAD tab and any other tab always return false.
        /// </summary>
        private bool FindReplaceCloudLinksCommand_CanExecute(object obj)
        {
            bool result;
            if (tcLinks.SelectedIndex == 0)
            {
                if (dgRevitLinks.SelectedItems.Count <= 0)
                    result = false;
                else if (TokenHandler.CurrentToken != null &&
                         doc.IsModelInCloud)
                    result = true;
                else
                {
                    result = false;
                }
            }
            else if (tcLinks.SelectedIndex == 1)
                result = false;
            else
                result = false;
            return result;
        }

        /// <summary>
        /// Repoints each selected Revit link to a cloud model. For every link, the subfolder
        /// derived from its current path is searched for under the APS folder picked in the dialog,
        /// that folder's items are listed, GetAPSItemLink picks a model, and the link is loaded
        /// from that model's cloud path. Each outcome is added to the report.
        /// </summary>
        private void FindReplaceCloudLinksCommand_Execute(GlobalParameterOptCond cond)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            if (!IsCloudModelSafeToProceed())
                return;

            // The dialog is seeded with the FilePath of the first selected row, read by late
            // binding, and opened in its cloud mode (the true argument).
            var frr = new FindAndReplaceRevit(doc, Conversions.ToString(NewLateBinding.LateGet(dgRevitLinks.SelectedItems[0], null, "FilePath", new object[0], null, null, null)), true);
            bool? dialogResult = frr.ShowDialog();
            // Since HasValue is also required, this passes only when the dialog returned true and
            // FindWhat is not empty; a cancelled or closed dialog does nothing.
            if ((!dialogResult.HasValue || dialogResult.GetValueOrDefault()) && !string.IsNullOrEmpty(frr.FindWhat) && dialogResult.HasValue)
            {
                if (frr.APSFolder == null)
                {
                    MessageBox.Show("No APS folder was selected. Please use the browse button to select a target folder.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    return;
                }

                var errorReport = new List<string>();
                int NumSelected = 0;
                int NumUpdated = 0;

                // Only the Revit tab does any work. On other tabs the summary still appears and
                // reports 0 of 0.
                if (tcLinks.SelectedIndex == 0)
                {
                    NumSelected = dgRevitLinks.SelectedItems.Count;
                    foreach (RevitLinkModel itm in dgRevitLinks.SelectedItems)
                    {
                        string NewPath = "";
                        try
                        {
                            var rlt = itm.RevitLinkType;
                            string oldFilePath = itm.FilePath;

                            if (string.IsNullOrEmpty(oldFilePath))
                            {
                                errorReport.Add($"FAILED: Link '{itm.LinkName}' has no file path. Skipping.");
                                Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name} - Link '{itm.LinkName}' has no file path. Skipping.");
                                continue;
                            }

                            string linkName = itm.LinkName;
                            string sepStyle = LinkTools.PickSlash(oldFilePath);
                            // LinkTools builds the folder part of the old path relative to the
                            // link name, using the separator style detected by PickSlash. That
                            // subpath is searched for anywhere below the picked folder.
                            string subpath = LinkTools.GetSubPath(oldFilePath, sepStyle, linkName);
                            var matchedAPSFolder = APSTools.GetAPSFolder(frr.APSFolder.HubId, frr.APSFolder.ProjectId, frr.APSFolder.Id, subpath, SearchOption.AllDirectories);

                            if (matchedAPSFolder == null)
                            {
                                errorReport.Add($"FAILED: APS folder not found for subfolder '{subpath}' in link '{itm.LinkName}'. The folder may not exist or the connection failed.");
                                Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name} - APS folder not found for subfolder '{subpath}' in link '{itm.LinkName}'. The folder may not exist or the connection failed.");
                                continue;
                            }

                            var APSItems = APSTools.GetAPSItems(frr.APSFolder.ProjectId, matchedAPSFolder.Id);
                            var itemLink = GetAPSItemLink(itm.RevitLinkType.Name, APSItems);

                            if (itemLink == null)
                            {
                                errorReport.Add($"FAILED: No matching cloud model found for '{itm.RevitLinkType.Name}' in the target APS folder.");
                                Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name} - No matching cloud model found for '{itm.RevitLinkType.Name}' in the target APS folder.");
                                continue;
                            }

                            if (itemLink is APSRevitCloudModel cloudModel)
                            {
                                // The new cloud path combines the host document's region with the
                                // matched model's project GUID and model GUID, so the link can
                                // point to a model in another project of the same region.
                                var GUID = new Guid(cloudModel.ModelGuid);
                                var PGUID = new Guid(cloudModel.ProjectGuid);
                                var cloudPath = doc.GetCloudModelPath();
                                NewPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(
                                    ModelPathUtils.ConvertCloudGUIDsToCloudPath(cloudPath.Region, PGUID, GUID));
                                errorReport.Add("Old path = " + oldFilePath);
                                errorReport.Add("New path = " + NewPath);
                                try
                                {
                                    // Revit links are loaded here with no transaction open, while
                                    // the CAD branches wrap their reloads in one. A failed load is
                                    // logged as a warning and reported, and the loop goes on with
                                    // the next link.
                                    rlt.LoadFrom(ModelPathUtils.ConvertCloudGUIDsToCloudPath(cloudPath.Region, PGUID, GUID), null);

                                    errorReport.Add("SUCCESS: Link path updated.");
                                    NumUpdated += 1;
                                }
                                catch (Exception ex2)
                                {
                                    ProjectData.SetProjectError(ex2);
                                    Exception e = ex2;
                                    errorReport.Add($"FAILED: File not found at {NewPath}, link path was NOT updated.");
                                    Logger.LogWarning(e);
                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any other failure for one link, such as an invalid GUID string, adds
                            // its message to the report and the loop continues with the remaining
                            // links.
                            Exception ex3 = ex;
                            errorReport.Add(ex3.Message);
                            errorReport.Add("FAILED: Unknown Error while trying to replace cloud folder path.");
                            Logger.LogError(MethodInfo.GetCurrentMethod().Name, ex3);
                        }
                    }
                    RefreshRevitLinks();
                }
                // FindWhat and ReplaceWith appear only in the report header. The cloud path itself
                // comes from the APS lookup, not from text replacement.
                if (MessageBox.Show(Conversions.ToString(NumUpdated) + " of " + Conversions.ToString(NumSelected) + " link paths updated. Would you like to view report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) == MessageBoxResult.Yes)
                    ShowErrorReport("Find what = " + frr.FindWhat + "\r\nReplace with = " + frr.ReplaceWith, NumSelected, NumUpdated, errorReport);
            }
        }

        public ICommand FindReplaceLinksCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(obj => FindReplaceLinksCommand_Execute((GlobalParameterOptCond)obj)), FindReplaceLinksCommand_CanExecute);
            }
        }

        /// <summary>
        /// Enabled on either link tab as long as its grid has a selected row.
        /// </summary>
        private bool FindReplaceLinksCommand_CanExecute(object obj)
        {
            bool result;
            if (tcLinks.SelectedIndex == 0)
            {
                if (dgRevitLinks.SelectedItems.Count <= 0)
                    result = false;
                else
                    result = true;
            }
            else if (tcLinks.SelectedIndex == 1)
            {
                if (dgCADLinks.SelectedItems.Count <= 0)
                    result = false;
                else
                    result = true;
            }
            else
                result = false;
            return result;
        }

        private void FindReplaceLinksCommand_Execute(GlobalParameterOptCond cond)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            if (!IsCloudModelSafeToProceed())
                return;

            var errorReport = new List<string>();
            int NumSelected = 0;
            int NumUpdated = 0;
            FindAndReplaceRevit frr;
            bool? nullable;
            switch (tcLinks.SelectedIndex)
            {
                case 0:
                    frr = new FindAndReplaceRevit(doc, Conversions.ToString(NewLateBinding.LateGet(dgRevitLinks.SelectedItems[0], null, "FilePath", new object[0], null, null, null)), false);
                    nullable = frr.ShowDialog();
                    if ((!nullable.HasValue || nullable.GetValueOrDefault()) && !string.IsNullOrEmpty(frr.FindWhat) && nullable.HasValue)
                    {
                        NumSelected = dgRevitLinks.SelectedItems.Count;
                        foreach (RevitLinkModel itm in dgRevitLinks.SelectedItems)
                        {
                            string NewPath = "";
                            try
                            {
                                var rlt = itm.RevitLinkType;
                                string oldFilePath = "";
                                // For an external file reference the absolute path is used;
                                // otherwise the model's FilePath is used. The two branches then
                                // apply the same replace, compare and load steps.
                                if (rlt.IsExternalFileReference())
                                {
                                    oldFilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference().GetAbsolutePath());
                                    // string.Replace is ordinal and replaces every occurrence.
                                    // Example: "C:/Proj/A/Link.rvt" with find "A" and replace "B"
                                    // becomes "C:/Proj/B/Link.rvt", then "C:\Proj\B\Link.rvt"
                                    // after the slash conversion.
                                    NewPath = oldFilePath.Replace(frr.FindWhat, frr.ReplaceWith);
                                    NewPath = NewPath.Replace("/", "\\");
                                    errorReport.Add("Old path = " + oldFilePath);
                                    errorReport.Add("New path = " + NewPath);
                                    // The comparison ignores case, so a replace that changes only
                                    // letter case counts as NO CHANGE. Because only the new path
                                    // has its slashes converted, a path that had forward slashes
                                    // always counts as changed.
                                    if (Operators.CompareString(oldFilePath.ToLower(), NewPath.ToLower(), false) != 0)
                                    {
                                        // The file must exist locally before LoadFrom is
                                        // attempted; a missing file is reported and the link is
                                        // left unchanged.
                                        bool FileExists = File.Exists(NewPath);
                                        if (FileExists)
                                        {
                                            rlt.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(NewPath), null);
                                            NumUpdated += 1;
                                            errorReport.Add("SUCCESS: Link path updated.");
                                        }
                                        else
                                        {
                                            errorReport.Add(string.Format("FAILED: File not found at {0}, link path was NOT updated.", NewPath));
                                        }
                                    }
                                    else
                                    {
                                        errorReport.Add("NO CHANGE: Old and New path are the same.");
                                    }
                                    errorReport.Add("");
                                }
                                else
                                {
                                    oldFilePath = itm.FilePath;
                                    NewPath = oldFilePath.Replace(frr.FindWhat, frr.ReplaceWith);
                                    NewPath = NewPath.Replace("/", "\\");
                                    errorReport.Add("Old path = " + oldFilePath);
                                    errorReport.Add("New path = " + NewPath);
                                    if (Operators.CompareString(oldFilePath.ToLower(), NewPath.ToLower(), false) != 0)
                                    {
                                        bool FileExists = File.Exists(NewPath);
                                        if (FileExists)
                                        {
                                            rlt.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(NewPath), null);
                                            NumUpdated += 1;
                                            errorReport.Add("SUCCESS: Link path updated.");
                                        }
                                        else
                                        {
                                            errorReport.Add(string.Format("FAILED: File not found at {0}, link path was NOT updated.", NewPath));
                                        }
                                    }
                                    else
                                    {
                                        errorReport.Add("NO CHANGE: Old and New path are the same.");
                                    }
                                    errorReport.Add("");
                                }
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                Exception e = ex;
                                errorReport.Add(e.Message);
                                errorReport.Add("FAILED: Unknown Error while trying to replace folder path.");
                                Logger.LogError(MethodInfo.GetCurrentMethod().Name, e);
                                ProjectData.ClearProjectError();
                            }
                        }
                        // The grid is reloaded from the document before the summary is shown, so
                        // successful repaths are already visible behind the message box.
                        RefreshRevitLinks();
                        if (MessageBox.Show(Conversions.ToString(NumUpdated) + " of " + Conversions.ToString(NumSelected) + " link paths updated. Would you like to view report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) == MessageBoxResult.Yes)
                            ShowErrorReport("Find what = " + frr.FindWhat + "\r\nReplace with = " + frr.ReplaceWith, NumSelected, NumUpdated, errorReport);
                    }
                    break;
                case 1:
                    // The CAD tab uses the plain FindAndReplace dialog with no seeded path, unlike
                    // the Revit tab.
                    FindAndReplace far = new FindAndReplace();
                    nullable = far.ShowDialog();
                    if ((!nullable.HasValue || nullable.GetValueOrDefault()) && !string.IsNullOrEmpty(far.FindWhat) && nullable.HasValue)
                    {
                        NumSelected = dgCADLinks.SelectedItems.Count;
                        // One transaction covers every selected CAD link. Each link has its own
                        // catch, so one failure does not stop the loop, and the commit keeps all
                        // reloads that succeeded.
                        using (Transaction t = new Transaction(doc, "Find and Replace CAD Links"))
                        {
                            t.Start();

                            foreach (CADLinkModel itm in dgCADLinks.SelectedItems)
                            {
                                string NewPath = "";
                                try
                                {
                                    var rlt = itm.CADLinkType;
                                    string oldFilePath = "";
                                    if (rlt.IsExternalFileReference())
                                    {
                                        oldFilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference().GetAbsolutePath());
                                    }
                                    else
                                    {
                                        // For CAD links that are not external file references, the
                                        // path comes from the CADLink external resource
                                        // reference's InSessionPath.
                                        oldFilePath = rlt.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.CADLink).InSessionPath;

                                        //if started with Autodesk Docs:// , need to replace it with a local folder
                                        string ACCDocsRedirect = "";

                                        if (doc.IsModelInCloud && oldFilePath.Contains("Autodesk Docs://"))
                                        {
                                            string GarbeRenXMLPath = GarbeRenDefaults.GetGarbeRenXML(doc);
                                            string CloudProjParentDir = GarbeRenXMLPath;
                                            int index = CloudProjParentDir.LastIndexOf(ACCDocsName);
                                            if (index >= 0)
                                            {
                                                CloudProjParentDir = CloudProjParentDir.Substring(0, index);
                                            }
                                            ACCDocsRedirect = CloudProjParentDir + ACCDocsName;
                                            oldFilePath = oldFilePath.Replace("Autodesk Docs://", ACCDocsRedirect);
                                        }
                                    }

                                    NewPath = oldFilePath.Replace(far.FindWhat, far.ReplaceWith);
                                    NewPath = NewPath.Replace("/", "\\");
                                    errorReport.Add("Old path = " + oldFilePath);
                                    errorReport.Add("New path = " + NewPath);
                                    if (Operators.CompareString(oldFilePath.ToLower(), NewPath.ToLower(), false) != 0)
                                    {
                                        bool FileExists = File.Exists(NewPath);
                                        if (FileExists)
                                        {
                                            rlt.LoadFrom(NewPath);
                                            NumUpdated += 1;
                                            errorReport.Add("SUCCESS: Link path updated.");
                                        }
                                        else
                                        {
                                            errorReport.Add($"FAILED: File not found at {NewPath}, link path was NOT updated.");
                                        }
                                    }
                                    else
                                    {
                                        errorReport.Add("NO CHANGE: Old and New path are the same.");
                                    }
                                    errorReport.Add("");
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    Exception e = ex;
                                    errorReport.Add(e.Message);
                                    errorReport.Add("FAILED: Unknown Error while trying to replace folder path.");
                                    Logger.LogError(MethodInfo.GetCurrentMethod().Name, e);
                                    ProjectData.ClearProjectError();
                                }
                            }
                            t.Commit();
                        }
                        RefreshCADLinks();
                        if (MessageBox.Show(Conversions.ToString(NumUpdated) + " of " + Conversions.ToString(NumSelected) + " link paths updated. Would you like to view report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) == MessageBoxResult.Yes)
                            ShowErrorReport("Find what = " + far.FindWhat + "\r\nReplace with = " + far.ReplaceWith, NumSelected, NumUpdated, errorReport);
                    }
                    break;
            }
        }

        public ICommand PickNewFolderCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(obj => PickNewFolderCommand_Execute((GlobalParameterOptCond)obj)), PickNewFolderCommand_CanExecute);
            }
        }

        /// <summary>
        /// Enabled on either link tab as long as its grid has a selected row.
        /// </summary>
        private bool PickNewFolderCommand_CanExecute(object obj)
        {
            bool result;
            if (tcLinks.SelectedIndex == 0)
            {
                if (dgRevitLinks.SelectedItems.Count <= 0)
                    result = false;
                else
                    result = true;
            }
            else if (tcLinks.SelectedIndex == 1)
            {
                if (dgCADLinks.SelectedItems.Count <= 0)
                    result = false;
                else
                    result = true;
            }
            else
                result = false;
            return result;
        }

        /// <summary>
        /// Lists files to the console and returns the full path of the first direct subdirectory of
        /// root named exactly "DC" (case-sensitive), or null. Each subdirectory is walked
        /// recursively before its name is checked, but the recursive results are discarded, so
        /// deeper "DC" folders are never returned. An unreadable directory is logged and yields
        /// null.
        /// </summary>
        private static object WalkDirectoryTree(DirectoryInfo root)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            object WalkDirectoryTreeRet = default;
            FileInfo[] files = null;
            DirectoryInfo[] subDirs = null;
            try
            {
                files = root.GetFiles("*.*");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
                return WalkDirectoryTreeRet;
            }
            if (files != null)
            {
                FileInfo[] array = files;
                foreach (FileInfo file in array)
                    Console.WriteLine(file.FullName);
                subDirs = root.GetDirectories();

                foreach (DirectoryInfo dirInfo in subDirs)
                {
                    // Resursive call for each subdirectory.
                    WalkDirectoryTree(dirInfo);
                    if (Operators.CompareString(dirInfo.Name, "DC", false) == 0)
                    {
                        WalkDirectoryTreeRet = dirInfo.FullName;
                        return WalkDirectoryTreeRet;
                    }
                }
            }
            return WalkDirectoryTreeRet;
        }

        public ICommand PickNewCloudFolderCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(obj => PickNewCloudFolderCommand_Execute((GlobalParameterOptCond)obj)), PickNewCloudFolderCommand_CanExecute);
            }
        }

        /// <summary>
        /// Same gate as the cloud find-and-replace: Revit tab only, at least one selected row, a
        /// current token and a cloud-hosted host document.
        /// </summary>
        private bool PickNewCloudFolderCommand_CanExecute(object obj)
        {
            bool result;
            if (tcLinks.SelectedIndex == 0)
            {
                if (dgRevitLinks.SelectedItems.Count <= 0)
                    result = false;
                else if (TokenHandler.CurrentToken != null &&
                         doc.IsModelInCloud)
                    result = true;
                else
                {
                    result = false;
                }
            }
            else if (tcLinks.SelectedIndex == 1)
                result = false;
            else
                result = false;
            return result;
        }

        /// <summary>
        /// Lets the user browse hubs for a folder and repoints each selected Revit link to the
        /// model in that folder that GetAPSItemLink chooses. Unlike the cloud find-and-replace, no
        /// subfolder search is done: only the picked folder's own items are considered.
        /// </summary>
        private void PickNewCloudFolderCommand_Execute(GlobalParameterOptCond cond)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            if (!IsCloudModelSafeToProceed())
                return;

            var hb = new HubsBrowserViewModel();
            var hbx = new HubsBrowser(hb);
            int NumSelected = 0;
            int NumUpdated = 0;
            var errorReport = new List<string>();
            string NewPath = "";
            // A cancelled browser skips all repathing, but the summary below still appears,
            // reporting 0 of 0.
            bool? dialogResult = hbx.ShowDialog();
            if (dialogResult.GetValueOrDefault())
            {
                var coloredFolder = hb.SelFolder;
                var proj = APSTools.GetAPSProject(coloredFolder.HubId, coloredFolder.ProjectId);
                var hub = APSTools.GetAPSHub(coloredFolder.HubId);
                var APSItems = APSTools.GetAPSItems(proj.Id, coloredFolder.Id);
                Guid PGUID = doc.GetCloudModelPath().GetProjectGUID();
                NumSelected = dgRevitLinks.SelectedItems.Count;
                foreach (RevitLinkModel itm in dgRevitLinks.SelectedItems)
                {
                    var linkPath = "";
                    var oldFilePath = "";
                    try
                    {
                        oldFilePath = itm.FilePath;
                        var rlt = itm.RevitLinkType;
                        var itemLink = GetAPSItemLink(itm.RevitLinkType.Name, APSItems);
                        if (itemLink == null)
                        {
                            errorReport.Add($"FAILED: No matching cloud model found for '{itm.RevitLinkType.Name}' in the target APS folder.");
                            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name} - No matching cloud model found for '{itm.RevitLinkType.Name}' in the target APS folder.");
                            continue;
                        }

                        if (itemLink is APSRevitCloudModel cloudModel)
                        {
                            var GUID = new Guid(cloudModel.ModelGuid);
                            var RPGUID = new Guid(cloudModel.ProjectGuid);
                            var cloudPath = doc.GetCloudModelPath();
                            linkPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(
                                ModelPathUtils.ConvertCloudGUIDsToCloudPath(cloudPath.Region, RPGUID, GUID));
                            errorReport.Add("Old path = " + oldFilePath);
                            errorReport.Add("New path = " + linkPath);

                            // The new user-visible cloud path must contain the link type's name;
                            // otherwise the item is reported as a mismatch and the link is not
                            // loaded.
                            if (linkPath.Contains(rlt.Name))
                            {
                                // NewPath is set while no load has succeeded yet, so it ends up as
                                // the folder of the first link that loaded, or of the last link
                                // attempted if none did. Removing "/" plus the type name leaves
                                // just the folder for the report header.
                                if (NumUpdated == 0)
                                {
                                    NewPath = linkPath.Replace(
                                        "/" + itm.RevitLinkType.Name, "");
                                }

                                try
                                {
                                    rlt.LoadFrom(ModelPathUtils.ConvertCloudGUIDsToCloudPath(cloudPath.Region, RPGUID, GUID), null);
                                    NumUpdated += 1;
                                    errorReport.Add("SUCCESS: Link path updated.");
                                }
                                catch (Exception ex2)
                                {
                                    ProjectData.SetProjectError(ex2);
                                    Exception e = ex2;
                                    errorReport.Add($"FAILED: File not found at {linkPath}, link path was NOT updated.");
                                    Logger.LogError(MethodInfo.GetCurrentMethod().Name, e);
                                    ProjectData.ClearProjectError();
                                }
                            }
                            else
                            {
                                errorReport.Add($"FAILED: File does not match {rlt.Name}, link path was NOT updated.");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        Exception e = ex;
                        errorReport.Add(e.Message);
                        errorReport.Add("FAILED: Unknown Error while picking new cloud model folder path.");
                        Logger.LogError(MethodInfo.GetCurrentMethod().Name, e);
                        ProjectData.ClearProjectError();
                    }
                }
                RefreshRevitLinks();
            }
            if (MessageBox.Show(Conversions.ToString(NumUpdated) + " of " + Conversions.ToString(NumSelected) + " link paths updated. Would you like to view report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) == MessageBoxResult.Yes)
                ShowErrorReport("New folder = " + NewPath, NumSelected, NumUpdated, errorReport);
        }
        public ICommand SelectAllLinksCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(obj => SelectAllLinksCommand_Execute((GlobalParameterOptCond)obj)), SelectAllLinksCommand_CanExecute);
            }
        }
        /// <summary>
        /// Always enabled. The execute step selects and focuses whichever grid belongs to the
        /// current tab and does nothing on any other tab.
        /// </summary>
        private bool SelectAllLinksCommand_CanExecute(object obj)
        {
            return true;
        }
        private void SelectAllLinksCommand_Execute(GlobalParameterOptCond cond)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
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
            get
            {
                return new RelayCommand(
                    _ => OnEditLinkedProject(),
                    _ => CanEditLinkedProject());
            }
        }

        /// <summary>
        /// Enabled only on the Revit tab with exactly one selected row; OnEditLinkedProject checks
        /// this again before doing anything.
        /// </summary>
        private bool CanEditLinkedProject()
        {
            return tcLinks.SelectedIndex == 0 && dgRevitLinks.SelectedItems.Count == 1;
        }

        /// <summary>
        /// Validates the single selection, its file path and a saved host document. It then finds
        /// the loaded link document through the first RevitLinkInstance whose name contains the
        /// link name, closes this window and starts the edit session. Any exception is shown and
        /// logged, and the session is cleared so no half-started session is left behind.
        /// </summary>
        private void OnEditLinkedProject()
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            try
            {
                if (dgRevitLinks.SelectedItems.Count != 1)
                {
                    MessageBox.Show("Please select exactly one Revit Link to edit.", "Edit Linked Project", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return;
                }
                var linkModel = dgRevitLinks.SelectedItems[0] as RevitLinkModel;
                if (linkModel == null || linkModel.RevitLinkType == null)
                {
                    MessageBox.Show("Invalid link selection.", "Edit Linked Project", MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                if (string.IsNullOrEmpty(linkModel.FilePath))
                {
                    MessageBox.Show("This link can't be opened for editing because its file location isn't available. The link may be unloaded or its file has moved — reload the link, then try again.",
                        "Edit Linked Project", MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                var hostModel = doc;
                if (string.IsNullOrEmpty(hostModel.PathName))
                {
                    MessageBox.Show("The current document must be saved before using this feature.",
                                    "Edit Linked Project", MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                var revitLinkType = linkModel.RevitLinkType;
                var revitLinkDocName = linkModel.LinkName;
                Document linkDoc = null;
                // Instance names contain the link name, so a containment match is used. The first
                // match wins, and its full instance name replaces revitLinkDocName for the
                // session.
                foreach (var instance in new FilteredElementCollector(hostModel)
                    .OfClass(typeof(RevitLinkInstance))
                    .OfType<RevitLinkInstance>()
                    .ToList())
                {
                    var sourceDoc = instance.GetLinkDocument();
                    if (instance.Name.Contains(revitLinkDocName))
                    {
                        revitLinkDocName = instance.Name;
                        linkDoc = sourceDoc;
                        break;
                    }
                }
                if (linkDoc == null)
                {
                    MessageBox.Show("Could not resolve the linked project document. Make sure the link is loaded.",
                                    "Edit Linked Project", MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                string sourceModelPath = linkDoc.PathName;
                // The window is closed before the session starts, so the session runs without this
                // window open.
                Close();
                var service = new EditLinkedProjectService();
                service.BeginSession(uiApp, hostModel, revitLinkType, revitLinkDocName, sourceModelPath);
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing the linked project");
                Logger.LogError($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}", ex);
                EditLinkedProjectSession.ClearSession();
            }
        }
        public ICommand ReloadLinksCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(obj => ReloadLinksCommand_Execute((GlobalParameterOptCond)obj)), ReloadLinksCommand_CanExecute);
            }
        }

        /// <summary>
        /// Enabled on either link tab as long as its grid has a selected row.
        /// </summary>
        private bool ReloadLinksCommand_CanExecute(object obj)
        {
            bool result;
            if (tcLinks.SelectedIndex == 0)
            {
                if (dgRevitLinks.SelectedItems.Count <= 0)
                    result = false;
                else
                    result = true;
            }
            else if (tcLinks.SelectedIndex == 1)
            {
                if (dgCADLinks.SelectedItems.Count <= 0)
                    result = false;
                else
                    result = true;
            }
            else
                result = false;
            return result;
        }

        /// <summary>
        /// On the Revit tab with LatestLSV set, each link is repointed to the newest matching model
        /// in the APS folder named like its current parent folder. It falls back to a plain Reload
        /// when there is no top folder, no matching item, or any exception. The CAD tab reloads its
        /// selected links in one transaction.
        /// </summary>
        private void ReloadLinksCommand_Execute(GlobalParameterOptCond cond)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            if (tcLinks.SelectedIndex == 0)
            {
                try
                {
                    foreach (RevitLinkModel itm in dgRevitLinks.SelectedItems)
                    {
                        if (LatestLSV)
                        {
                            try
                            {
                                var revitPath = Strings.Split(itm.FilePath, "/");
                                var APSHubs = APSTools.GetAPSHubs();
                                var hub = APSTools.GetAPSHub(doc.GetHubId());
                                var proj = APSTools.GetAPSProject(doc.GetHubId(), doc.GetProjectId());
                                var topFolders = APSTools.GetProjectTopAPSFolders(hub.Id, proj.Id);
                                var topFolder = topFolders.FirstOrDefault();
                                if (topFolder == null)
                                {
                                    Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name} - No top-level folders found for project '{proj.Id}'. Falling back to standard reload.");
                                    itm.RevitLinkType.Reload();
                                    continue;
                                }

                                // The second-to-last segment of the "/"-split FilePath is the
                                // link's parent folder name; for ".../Models/Arch.rvt" it is
                                // "Models". That name is searched for anywhere below the project's
                                // first top folder.
                                var APSFolder = APSTools.GetAPSFolder(hub.Id, proj.Id, topFolder.Id, revitPath[revitPath.Count() - 2], SearchOption.AllDirectories);
                                var APSItems = APSTools.GetAPSItems(proj.Id, APSFolder.Id);
                                var rlt = itm.RevitLinkType;
                                var itemLink = GetAPSItemLink(itm.RevitLinkType.Name, APSItems);
                                if (itemLink == null)
                                {
                                    Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name} - No matching cloud model found for '{itm.RevitLinkType.Name}'. Falling back to standard reload.");
                                    itm.RevitLinkType.Reload();
                                    continue;
                                }
                                if (itemLink is APSRevitCloudModel cloudModel)
                                {
                                    var GUID = new Guid(cloudModel.ModelGuid);
                                    var RPGUID = new Guid(cloudModel.ProjectGuid);
                                    var cloudPath = doc.GetCloudModelPath();
                                    string newPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(
                                       ModelPathUtils.ConvertCloudGUIDsToCloudPath(cloudPath.Region, RPGUID, GUID));
                                    rlt.LoadFrom(ModelPathUtils.ConvertCloudGUIDsToCloudPath(cloudPath.Region, RPGUID, GUID),
                                                   null);
                                }
                            }
                            catch (Exception ex)
                            {
                                // Any failure in the APS lookup or load falls back to a plain
                                // reload of the same link, and the error is logged only as a
                                // warning.
                                ProjectData.SetProjectError(ex);
                                Exception e = ex;
                                itm.RevitLinkType.Reload();
                                Logger.LogWarning(e);
                                ProjectData.ClearProjectError();
                            }
                        }
                        else
                        {
                            itm.RevitLinkType.Reload();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // An exception that escapes the inner handling, such as a failing fallback
                    // Reload, ends the loop, so the remaining selected links are not processed.
                    // The grid is still refreshed afterwards.
                    ProjectData.SetProjectError(ex);
                    Exception e = ex;
                    Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("reloading the Revit Links");
                    Logger.LogError(MethodInfo.GetCurrentMethod().Name, e);
                    ProjectData.ClearProjectError();
                }
                RefreshRevitLinks();
            }
            else if (tcLinks.SelectedIndex == 1)
            {
                using (Transaction t = new Transaction(doc, "Reload CAD Links"))
                {
                    t.Start();

                    foreach (CADLinkModel itm in dgCADLinks.SelectedItems)
                        itm.CADLinkType.Reload();
                    t.Commit();
                }

                RefreshCADLinks();
            }
        }
        public ICommand UnloadLinksCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(obj => UnloadLinksCommand_Execute((GlobalParameterOptCond)obj)), UnloadLinksCommand_CanExecute);
            }
        }

        /// <summary>
        /// Besides deciding whether the command is enabled, this sets IsRevitSelected on every
        /// requery, which switches the find-and-replace and pick-folder tooltips to match the
        /// active tab.
        /// </summary>
        private bool UnloadLinksCommand_CanExecute(object obj)
        {
            bool result;
            if (tcLinks.SelectedIndex == 0)
            {
                IsRevitSelected = false;
                if (dgRevitLinks.SelectedItems.Count <= 0)
                    result = false;
                else
                    result = true;
            }
            else if (tcLinks.SelectedIndex == 1)
            {
                IsRevitSelected = true;
                if (dgCADLinks.SelectedItems.Count <= 0)
                    result = false;
                else
                    result = true;
            }
            else
                result = false;
            return result;
        }

        private void UnloadLinksCommand_Execute(GlobalParameterOptCond cond)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            if (tcLinks.SelectedIndex == 0)
            {
                try
                {
                    // Revit links are unloaded with no transaction, while the CAD branch uses one.
                    // A failure partway stops the remaining unloads, shows an error dialog, and
                    // the grid is refreshed after the catch either way.
                    foreach (RevitLinkModel itm in dgRevitLinks.SelectedItems)
                        itm.RevitLinkType.Unload(null);
                    RefreshRevitLinks();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception e = ex;
                    Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("unloading the Revit Links");
                    Logger.LogError(MethodInfo.GetCurrentMethod().Name, e);
                    ProjectData.ClearProjectError();
                }
                RefreshRevitLinks();
            }
            else if (tcLinks.SelectedIndex == 1)
            {
                using (Transaction t = new Transaction(doc, "Unload CAD Links"))
                {
                    t.Start();

                    foreach (CADLinkModel itm in dgCADLinks.SelectedItems)
                        itm.CADLinkType.Unload();
                    t.Commit();
                }

                RefreshCADLinks();
            }
        }

        /// <summary>
        /// Disposes the external event and drops the handler reference when the window closes,
        /// whichever path closed it.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            exEvent.Dispose();
            exEvent = null;
            handler = null;
        }
    }
}
