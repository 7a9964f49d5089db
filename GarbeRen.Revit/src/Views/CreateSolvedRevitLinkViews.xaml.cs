/*
 * Lets the user choose which views to create from the solved option-set links placed in the host
 * Revit document. RefreshAll finds every RevitLinkInstance whose MasterSetData entity has an
 * OptionSetCode matching an option set in the project spec file, and sorts these links into
 * local-file and cloud collections. For each linked file it groups the views by view family, and
 * it merges all of these views into one master ViewGroups list. Each checkbox handler updates the
 * selection, then calls RefreshSolvedOptionSets to rebuild the filtered trees from the full
 * collections, then sets ErrorMessage if a matching link is not loaded. The create command only
 * closes the dialog with DialogResult true once some filtered view is checked.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using ADWindows = Autodesk.Windows;
using System.Collections.ObjectModel;
using System.Windows.Input;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Autodesk.Revit.DB;
using SchemaProvider = GarbeRen.Revit.SchemaProvider;
using ElementDaoFactory = GarbeRen.DataIsolation.ElementDaoFactory;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for CreateSolvedRevitLinkViews.xaml
    /// </summary>
    public partial class CreateSolvedRevitLinkViews : Window
    {
        /// <summary>
        /// Spec file path read by GarbeRenXml; empty until RefreshAll sets it. CheckUnloadedLinks
        /// reads the option sets from it again on each call.
        /// </summary>
        private string lspecfile;
        /// <summary>
        /// Both directories are recomputed on every RefreshAll call; diSolvedSets is the project
        /// directory plus the OptionSetsCategory subfolder.
        /// </summary>
        private DirectoryInfo diProject;
        private DirectoryInfo diSolvedSets;

        /// <summary>
        /// Host document; the link lookups, collectors and GetElement calls all run against it.
        /// </summary>
        public Document doc;

        /// <summary>
        /// RefreshAll runs before DataContext is assigned, so the bound collections are already
        /// filled when the bindings first resolve.
        /// </summary>
        public CreateSolvedRevitLinkViews(Document _doc)
        {
            lspecfile = "";

            InitializeComponent();

            doc = _doc;

            RefreshAll();

            // Only ever set to true here; the bool dependency property otherwise keeps its default
            // of false.
            if (doc.IsModelInCloud) IsActiveDocumentCloudModel = true;

            DataContext = this;
        }

        /// <summary>
        /// Cleared at the start of each unloaded-link check; it then holds at most one message,
        /// naming the first unloaded link found.
        /// </summary>
        public string ErrorMessage
        {
            get => (string)GetValue(ErrorMessageProperty);
            set => SetValue(ErrorMessageProperty, value);
        }
        public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register(nameof(ErrorMessage), typeof(string), typeof(CreateSolvedRevitLinkViews));

        public bool IsActiveDocumentCloudModel
        {
            get => (bool)GetValue(IsActiveDocumentCloudModelProperty);
            set => SetValue(IsActiveDocumentCloudModelProperty, value);
        }
        public static readonly DependencyProperty IsActiveDocumentCloudModelProperty =
            DependencyProperty.Register(nameof(IsActiveDocumentCloudModel), typeof(bool), typeof(CreateSolvedRevitLinkViews));

        /// <summary>
        /// Unfiltered local-file links, one entry per option set that has at least one local link;
        /// RefreshAll rebuilds it.
        /// </summary>
        public ObservableCollection<SolvedOptionSet> SolvedOptionSets
        {
            get => (ObservableCollection<SolvedOptionSet>)GetValue(SolvedOptionSetsProperty);
            set => SetValue(SolvedOptionSetsProperty, value);
        }
        public static readonly DependencyProperty SolvedOptionSetsProperty =
            DependencyProperty.Register(nameof(SolvedOptionSets), typeof(ObservableCollection<SolvedOptionSet>), typeof(CreateSolvedRevitLinkViews));

        /// <summary>
        /// Cloud counterpart of SolvedOptionSets; it holds only cloud links whose documents were
        /// loaded when RefreshAll ran.
        /// </summary>
        public ObservableCollection<SolvedOptionSet> CloudSolvedOptionSets
        {
            get => (ObservableCollection<SolvedOptionSet>)GetValue(CloudSolvedOptionSetsProperty);
            set => SetValue(CloudSolvedOptionSetsProperty, value);
        }
        public static readonly DependencyProperty CloudSolvedOptionSetsProperty =
            DependencyProperty.Register(nameof(CloudSolvedOptionSets), typeof(ObservableCollection<SolvedOptionSet>), typeof(CreateSolvedRevitLinkViews));

        /// <summary>
        /// Replaced as a whole on every refresh with new objects. Only IsEnabled is carried over to
        /// each view, so check marks set in the previous filtered tree are lost.
        /// </summary>
        public ObservableCollection<SolvedOptionSet> SolvedOptionSetsFiltered
        {
            get => (ObservableCollection<SolvedOptionSet>)GetValue(SolvedOptionSetsFilteredProperty);
            set => SetValue(SolvedOptionSetsFilteredProperty, value);
        }
        public static readonly DependencyProperty SolvedOptionSetsFilteredProperty =
            DependencyProperty.Register(nameof(SolvedOptionSetsFiltered), typeof(ObservableCollection<SolvedOptionSet>), typeof(CreateSolvedRevitLinkViews));

        public ObservableCollection<SolvedOptionSet> CloudSolvedOptionSetsFiltered
        {
            get => (ObservableCollection<SolvedOptionSet>)GetValue(CloudSolvedOptionSetsFilteredProperty);
            set => SetValue(CloudSolvedOptionSetsFilteredProperty, value);
        }
        public static readonly DependencyProperty CloudSolvedOptionSetsFilteredProperty =
            DependencyProperty.Register(nameof(CloudSolvedOptionSetsFiltered), typeof(ObservableCollection<SolvedOptionSet>), typeof(CreateSolvedRevitLinkViews));

        /// <summary>
        /// Option sets from the spec file; their IsSelected flags drive filter mode 1 and the
        /// option-set link check.
        /// </summary>
        public ObservableCollection<OptSet> OptionSets
        {
            get => (ObservableCollection<OptSet>)GetValue(OptionSetsProperty);
            set => SetValue(OptionSetsProperty, value);
        }
        public static readonly DependencyProperty OptionSetsProperty =
            DependencyProperty.Register(nameof(OptionSets), typeof(ObservableCollection<OptSet>), typeof(CreateSolvedRevitLinkViews));

        /// <summary>
        /// Option groups; the IsSelected flags of their OptSels drive filter mode 0 and the
        /// option-group link check.
        /// </summary>
        public ObservableCollection<OptGroup> OptGroups
        {
            get => (ObservableCollection<OptGroup>)GetValue(OptGroupsProperty);
            set => SetValue(OptGroupsProperty, value);
        }
        public static readonly DependencyProperty OptGroupsProperty =
            DependencyProperty.Register(nameof(OptGroups), typeof(ObservableCollection<OptGroup>), typeof(CreateSolvedRevitLinkViews));

        /// <summary>
        /// Master list of views keyed by group name and view name, merged across all links plus the
        /// host's own sections. Its checked views decide which views survive in the filtered trees.
        /// </summary>
        public ObservableCollection<ViewGroup> ViewGroups
        {
            get => (ObservableCollection<ViewGroup>)GetValue(ViewGroupsProperty);
            set => SetValue(ViewGroupsProperty, value);
        }
        public static readonly DependencyProperty ViewGroupsProperty =
            DependencyProperty.Register(nameof(ViewGroups), typeof(ObservableCollection<ViewGroup>), typeof(CreateSolvedRevitLinkViews));

        /// <summary>
        /// 0 filters by selected options in OptGroups, 1 by selected OptionSets; any other value
        /// applies no option filter.
        /// </summary>
        public int SelOptFilterIndex
        {
            get => (int)GetValue(SelOptFilterIndexProperty);
            set => SetValue(SelOptFilterIndexProperty, value);
        }
        public static readonly DependencyProperty SelOptFilterIndexProperty =
            DependencyProperty.Register(nameof(SelOptFilterIndex), typeof(int), typeof(CreateSolvedRevitLinkViews), new FrameworkPropertyMetadata(OnSelOptFilterIndexChanged));

        /// <summary>
        /// Fires on every change of the index, including changes from a binding, and rebuilds both
        /// filtered trees. It does not fire for the initial default of 0.
        /// </summary>
        private static void OnSelOptFilterIndexChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var cp = (CreateSolvedRevitLinkViews)d;
            cp.RefreshSolvedOptionSets();
        }

        #region EventHandlers
        /// <summary>
        /// Each selection handler follows the same order: the selection changes first, then the
        /// trees are refiltered, then the links are checked, so the message reflects the new
        /// selection.
        /// </summary>
        private void OptionSet_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(OptionSet_Click)}");

            RefreshSolvedOptionSets();

            CheckUnloadedLinksForOptionSets();
        }

        private void CheckAllOptSets_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckAllOptSets_Click)}");

            // Set every option set's IsSelected, then refilter and check the links once for the
            // whole batch.
            foreach (OptSet ost in OptionSets)
            {
                ost.IsSelected = true;
            }

            RefreshSolvedOptionSets();

            CheckUnloadedLinksForOptionSets();
        }

        private void UncheckAllOptSets_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(UncheckAllOptSets_Click)}");

            foreach (OptSet ost in OptionSets)
            {
                ost.IsSelected = false;
            }

            RefreshSolvedOptionSets();

            CheckUnloadedLinksForOptionSets();
        }

        /// <summary>
        /// Pushes the group checkbox state down to each of its option selections before
        /// refiltering.
        /// </summary>
        private void OptionGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(OptionGroup_Click)}");

            var cbx = (CheckBox)sender;
            var opg = (OptGroup)cbx.DataContext;

            // Copies the group's current IsSelected onto every OptSel in the group, so the
            // children follow the parent.
            foreach (OptSel osl in opg.OptSels)
            {
                osl.IsSelected = opg.IsSelected;
            }

            RefreshSolvedOptionSets();

            CheckUnloadedLinksForOptionGroups();
        }

        private void OptSel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(OptSel_Click)}");

            RefreshSolvedOptionSets();

            CheckUnloadedLinksForOptionGroups();
        }

        private void CheckAllOpts_Click(object sender, RoutedEventArgs e)
        {

            CheckAllOpts(true);
            
        }

        private void UncheckAllOpts_Click(object sender, RoutedEventArgs e)
        {

            CheckAllOpts(false);

        }

        /// <summary>
        /// Shared by the check-all and uncheck-all buttons; chk is passed to each group's
        /// SelAllOpts.
        /// </summary>
        private void CheckAllOpts(bool chk)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckAllOpts)}");

            foreach (var og in OptGroups)
            {
                og.SelAllOpts(chk); 
            }

            RefreshSolvedOptionSets();

            CheckUnloadedLinksForOptionGroups();
        }

        /// <summary>
        /// Pushes the clicked group's check state to its views in the master list, then refilters,
        /// because the filtered trees keep only checked views.
        /// </summary>
        private void ViewGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(ViewGroup_Click)}");

            var cbx = (CheckBox)sender;
            var vwg = (ViewGroup)cbx.DataContext;

            // The false second argument is passed to CheckAllViews as given.
            vwg.CheckAllViews((bool)vwg.IsChecked, false);
            RefreshSolvedOptionSets();
            CheckUnloadedLinksForViews();
        }

        private void View_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(View_Click)}");
            RefreshSolvedOptionSets();
            CheckUnloadedLinksForViews();
        }

        private void CheckAllViews_Click(object sender, RoutedEventArgs e)
        {

            CheckAllViews(true);

        }

        private void UncheckAllViews_Click(object sender, RoutedEventArgs e)
        {

            CheckAllViews(false);

        }

        /// <summary>
        /// Sets each master view group's IsChecked and then cascades chk to its views through
        /// CheckAllViews.
        /// </summary>
        private void CheckAllViews(bool chk)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckAllViews)}");

            foreach (var og in ViewGroups)
            {
                og.IsChecked = chk;
                og.CheckAllViews(chk, false);
            }

            RefreshSolvedOptionSets();

            CheckUnloadedLinksForViews();
        }

        /// <summary>
        /// Acts on the filtered tree only and does not refilter; RefreshSolvedOptionSets would
        /// rebuild the tree and drop the marks just set.
        /// </summary>
        private void SolvedOptionSet_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(SolvedOptionSet_Click)}");

            var cbx = (CheckBox)sender;
            var sors = (SolvedOptionSet)cbx.DataContext;

            sors.CheckAll(sors.IsChecked);
        }

        private void SolvedRevitFile_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(SolvedRevitFile_Click)}");

            var cbx = (CheckBox)sender;
            var srf = (SolvedRevitFile)cbx.DataContext;
            srf.CheckAll(srf.IsChecked);
        }

        /// <summary>
        /// Copies the group state only to enabled views, so disabled views keep their current
        /// state.
        /// </summary>
        private void SolvedViewGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(SolvedViewGroup_Click)}");

            var cbx = (CheckBox)sender;
            var vg = (ViewGroup)cbx.DataContext;
            foreach (ViewModel vm in vg.Views)
            {
                if (vm.IsEnabled)
                {
                    vm.IsChecked = vg.IsChecked;
                }
            }
        }

        /// <summary>
        /// The four cloud buttons act only on CloudSolvedOptionSetsFiltered; the local-file tree is
        /// untouched.
        /// </summary>
        private void CheckAllCloud_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckAllCloud_Click)}");

            foreach (var sor in CloudSolvedOptionSetsFiltered)
            {
                sor.CheckAll(true);
            }
        }

        private void UncheckAllCloud_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(UncheckAllCloud_Click)}");

            foreach (var sor in CloudSolvedOptionSetsFiltered)
            {
                sor.CheckAll(false);
            }
        }

        private void ExpandAllCloud_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(ExpandAllCloud_Click)}");

            foreach (var sor in CloudSolvedOptionSetsFiltered)
            {
                sor.ExpandAll(true);
            }
        }

        private void CollapseAllCloud_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CollapseAllCloud_Click)}");

            foreach (var sor in CloudSolvedOptionSetsFiltered)
            {
                sor.ExpandAll(false);
            }
        }

        /// <summary>
        /// The four buttons below act only on the local-file filtered tree.
        /// </summary>
        private void CheckAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckAll_Click)}");

            foreach (var sor in SolvedOptionSetsFiltered)
            {
                sor.CheckAll(true);
            }
        }

        private void UncheckAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(UncheckAll_Click)}");

            foreach (var sor in SolvedOptionSetsFiltered)
            {
                sor.CheckAll(false);
            }
        }

        private void ExpandAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(ExpandAll_Click)}");

            foreach (var sor in SolvedOptionSetsFiltered)
            {
                sor.ExpandAll(true);
            }
        }

        private void CollapseAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CollapseAll_Click)}");

            foreach (var sor in SolvedOptionSetsFiltered)
            {
                sor.ExpandAll(false);
            }
        }

        /// <summary>
        /// DialogResult false tells the caller to create nothing.
        /// </summary>
        private void Close_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }

        /// <summary>
        /// If the InsertSolvedRevitLinks dialog is confirmed, the chosen links are inserted and
        /// RefreshAll rebuilds every collection. This replaces the current option, option-set and
        /// view selections.
        /// </summary>
        private void AddLink_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(AddLink_Click)}");

            var ilrw = new InsertSolvedRevitLinks(doc);

            // A null ShowDialog result counts as cancelled.
            if (ilrw.ShowDialog() ?? false)
            {
                MasterSetTools.InsertSolvedRevitLinks(doc, ilrw.SolvedOptionSets.ToList());

                RefreshAll();
            }
        }
        #endregion

        #region Filters
        /// <summary>
        /// Applies the same option and view criteria to both sources. New collections are assigned
        /// so that the bindings pick up fresh instances.
        /// </summary>
        private void RefreshSolvedOptionSets()
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(RefreshSolvedOptionSets)}");

            var server = FilterAndOrganizeSolvedOptionSets(SolvedOptionSets.ToList());
            var cloud = FilterAndOrganizeSolvedOptionSets(CloudSolvedOptionSets.ToList());

            SolvedOptionSetsFiltered = new ObservableCollection<SolvedOptionSet>(server);
            CloudSolvedOptionSetsFiltered = new ObservableCollection<SolvedOptionSet>(cloud);
        }
        #endregion

        #region LinkDependency
        /// <summary>
        /// Reads the option sets from the spec file again and keeps those with any option code
        /// equal to a selected one; codes are compared case-sensitively. Example: with {A1}
        /// selected, a set holding A1 and B2 is kept and a set holding only B2 is dropped.
        /// </summary>
        private void CheckUnloadedLinks(List<OptSel> optSels)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckUnloadedLinks)}");

            var OptSets = GarbeRenXml.GetOptSets(lspecfile).ToList();

            OptSets = OptSets
                .Where(ost =>
                    ost.OptSels.Any(os => optSels
                        .Any(osel => osel.Code == os.Code)))
                .ToList();

            CheckAndReportUnloadedRevitLinks(OptSets);
        }

        /// <summary>
        /// Option sets are already chosen here, so they go straight to the report.
        /// </summary>
        private void CheckUnloadedLinks(List<OptSet> OptSets)
        {
            CheckAndReportUnloadedRevitLinks(OptSets);
        }

        /// <summary>
        /// Checks the option sets in order, and for each one scans the links whose OptionSetCode
        /// matches case-insensitively. The first matching link with no loaded document sets the
        /// message and stops both loops through chkBreak.
        /// </summary>
        private void CheckAndReportUnloadedRevitLinks(List<OptSet> OptSets)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckAndReportUnloadedRevitLinks)}");

            ErrorMessage = "";

            var schemaDto = SchemaProvider.MasterSetDataSchema();

            var cLinks = new FilteredElementCollector(doc);

            var links = cLinks.OfClass(typeof(RevitLinkInstance)).ToList();

            bool chkBreak = false;

            foreach (OptSet ost in OptSets)
            {
                if (chkBreak) { break; }

                foreach (RevitLinkInstance rli in links)
                {
                    if (chkBreak) { break; }

                    var elementDao = ElementDaoFactory.Create(rli);
                    var entityDao = elementDao.GetEntity(schemaDto);

                    // Links without a valid MasterSetData entity are not solved option-set links
                    // and are skipped.
                    if (!entityDao.IsValid()) { continue; }

                    if (entityDao.Get<string>("OptionSetCode").ToLower()
                        != ost.Code.ToLower())
                    {
                        continue;
                    }
                    else
                    {
                        var oDoc = rli.GetLinkDocument();

                        // A loaded link has a document and needs no report.
                        if (oDoc != null)  { continue; }

                        var tName = rli.Name;
                        // Trims the instance name after the first ".rvt". Example: "Tower.rvt : 2
                        // : Shared" becomes "Tower.rvt".
                        tName = tName.Substring(0, tName.IndexOf(".rvt") + ".rvt".Length);

                        ErrorMessage = "The link '" + tName + "' is not loaded.";

                        chkBreak = true;
                    }
                }
            }
        }

        /// <summary>
        /// Flattens the selected OptSels across all groups and checks the option sets that use any
        /// of them.
        /// </summary>
        private void CheckUnloadedLinksForOptionGroups()
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckUnloadedLinksForOptionGroups)}");

            var optSels = new List<OptSel>();

            optSels = OptGroups.Select(opg => opg.OptSels)
                .SelectMany(osl => osl)
                .Where(osl => osl.IsSelected)
                .ToList();

            CheckUnloadedLinks(optSels);
        }

        /// <summary>
        /// Checks only the option sets ticked in OptionSets.
        /// </summary>
        private void CheckUnloadedLinksForOptionSets()
        {
            var OptSets = new List<OptSet>();

            OptSets = OptionSets.Where(ost => ost.IsSelected).ToList();

            CheckUnloadedLinks(OptSets);
        }

        /// <summary>
        /// Runs both checks in turn; the second check clears ErrorMessage first, so only its result
        /// remains visible.
        /// </summary>
        private void CheckUnloadedLinksForViews()
        {
            CheckUnloadedLinksForOptionGroups();

            CheckUnloadedLinksForOptionSets();
        }
        #endregion

        /// <summary>
        /// Builds a pruned copy of the given tree. An option set is kept only if it passes the
        /// option filter and at least one of its files still has a checked view. Files without such
        /// views are dropped.
        /// </summary>
        private List<SolvedOptionSet> FilterAndOrganizeSolvedOptionSets(List<SolvedOptionSet> solvedOptionSets)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(FilterAndOrganizeSolvedOptionSets)}");

            var lst = new List<SolvedOptionSet>();

            foreach (var sorv in solvedOptionSets)
            {
                // Mode 0 keeps the set if any of its options matches, by code, a selected OptSel
                // in any group.
                if (SelOptFilterIndex == 0)
                {
                    var blFound = false;
                    foreach (OptSel osl in sorv.OptionSet.OptSels)
                    {
                        foreach (OptGroup opg in OptGroups)
                        {
                            foreach (OptSel osli in opg.OptSels)
                            {
                                if (osli.Code == osl.Code)
                                {
                                    if (osli.IsSelected)
                                    {
                                        // The break leaves only the innermost loop; the flag stays
                                        // true, so the result is the same.
                                        blFound = true; break;
                                    }
                                }
                            }
                        }
                    }

                    // The set fails the option filter and gets no copy.
                    if (!blFound) continue;
                }
                else if (SelOptFilterIndex == 1)
                {
                    // Mode 1 keeps the set only if an option set with the same code is ticked in
                    // OptionSets.
                    var optSets = OptionSets.Where(ost => ost.Code == sorv.OptionSet.Code && ost.IsSelected);
                    if (optSets.Count() < 1) continue;
                }

                // The copy shares the source's OptionSet object; only the file list and views are
                // new.
                var new_sor = new SolvedOptionSet
                {
                    OptionSet = sorv.OptionSet
                };

                foreach (SolvedRevitFile srfArb in sorv.SolvedRevitFiles)
                {
                    SolvedRevitFile srf;
                    SolvedRevitFile srf_copy;
                    // The cloud copy is built from the APS model when one is set, otherwise from
                    // the project GUID, model GUID and name. Local copies come from the FileInfo.
                    // The views are still read from the source file srf.
                    if (srfArb is SolvedRevitCloudFile)
                    {
                        var srfCld = (SolvedRevitCloudFile)srfArb;
                        if (srfCld.APSRevitCloudModel == null)
                            srf_copy = new SolvedRevitCloudFile(srfCld.ProjectGuid, srfCld.ModelGuid, srfCld.Name);
                        else
                        {
                            srf_copy = new SolvedRevitCloudFile(srfCld.APSRevitCloudModel);
                        }

                        srf = srfCld;
                    }
                    else
                    {
                        var srfLoc = (SolvedRevitLocalFile)srfArb;
                        var srf_copy_loc = new SolvedRevitLocalFile(srfLoc.FileInfo);
                        srf = srfLoc;
                        srf_copy = srf_copy_loc;
                    }

                    var vgs = new List<ViewGroup>();

                    // Example: if the master group "Floor Plan" has "Level 1" checked, the source
                    // group "Floor Plan" keeps only its "Level 1" view. A group with no matching
                    // name keeps nothing.
                    foreach (var vg in srf.ViewGroups)
                    {
                        var vg_new = new ViewGroup(vg.Name);

                        foreach (ViewModel vm in vg.Views)
                        {
                            foreach (ViewGroup vgChk in ViewGroups)
                            {
                                if (vgChk.Name == vg.Name)
                                {
                                    var tp = vgChk.Views.Where(vmTmp =>
                                        vmTmp.View.Name == vm.View.Name && vmTmp.IsChecked == true);

                                    if (tp.Count() > 0)
                                    {
                                        // A fresh ViewModel carries over only IsEnabled, so a view
                                        // that already exists in the host stays disabled in the
                                        // filtered tree.
                                        var vm_new = new ViewModel(vm.View);
                                        vm_new.IsEnabled = vm.IsEnabled;
                                        vg_new.Views.Add(vm_new);
                                    }
                                }
                            }
                        }

                        // Empty groups, files and sets are left out, so the tree never shows a
                        // node with nothing under it.
                        if (vg_new.Views.Count > 0) { vgs.Add(vg_new); }
                    }

                    if (vgs.Count > 0)
                    {
                        srf_copy.ViewGroups = new ObservableCollection<ViewGroup>(vgs);
                        new_sor.SolvedRevitFiles.Add(srf_copy);
                    }
                }

                if (new_sor.SolvedRevitFiles.Count > 0) { lst.Add(new_sor); }
            }

            return lst;
        }

        #region Commands
        /// <summary>
        /// A new RelayCommand is created on each read of the property.
        /// </summary>
        public ICommand CreateSelectedViewsCommand =>
            new RelayCommand(CreateSelectedViewsCommand_Execute, CreateSelectedViewsCommand_CanExecute);

        /// <summary>
        /// True as soon as any view in either filtered tree is checked.
        /// </summary>
        private bool CreateSelectedViewsCommand_CanExecute(object obj)
        {
            var allSets = new List<SolvedOptionSet>();
            allSets.AddRange(SolvedOptionSetsFiltered);
            allSets.AddRange(CloudSolvedOptionSetsFiltered);

            foreach (var sor in allSets)
            {
                foreach (var srf in sor.SolvedRevitFiles)
                {
                    foreach (var vg in srf.ViewGroups)
                    {
                        foreach (var vm in vg.Views)
                        {
                            if (vm.IsChecked == true) return true;
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Only closes with DialogResult true; the caller creates the views.
        /// </summary>
        private void CreateSelectedViewsCommand_Execute(object obj)
        {
            DialogResult = true;
            Close();
        }
        #endregion

        #region STARTUPFUNCTIONS
        /// <summary>
        /// Rebuilds every collection from the document and the spec file, then refilters. It runs
        /// at construction and again after links are added.
        /// </summary>
        public void RefreshAll()
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(RefreshAll)}");

            var schemaDto = SchemaProvider.MasterSetDataSchema();

            var cLinks = new FilteredElementCollector(doc);
            var links = cLinks.OfClass(typeof(RevitLinkInstance)).ToList();

            // The same plan, schedule and section filter selects views in each linked document.
            // cAllView applies it to the host to detect views already created there.
            var filterList = new List<ElementFilter>();
            filterList.Add(new ElementClassFilter(typeof(ViewPlan)));
            filterList.Add(new ElementClassFilter(typeof(ViewSchedule)));
            filterList.Add(new ElementClassFilter(typeof(ViewSection)));
            var cAllView = new FilteredElementCollector(doc);
            cAllView.WherePasses(new LogicalOrFilter(filterList));

            lspecfile = GarbeRenDefaults.GetGarbeRenXML(doc);
            diProject = GarbeRenDefaults.GetProjectDir(doc);
            diSolvedSets = new DirectoryInfo(
                diProject.FullName + "\\" + GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory);

            // The arguments are passed to GetOptGroups as given.
            OptGroups = GarbeRenXml.GetOptGroups(lspecfile, null, null, true);

            var lstOptSets = GarbeRenXml.GetOptSets(lspecfile);
            OptionSets = new ObservableCollection<OptSet>(lstOptSets);

            SolvedOptionSets = new ObservableCollection<SolvedOptionSet>();
            CloudSolvedOptionSets = new ObservableCollection<SolvedOptionSet>();

            // Each option set gets one local bucket and one cloud bucket; only buckets that
            // receive files are kept.
            foreach (var oSet in lstOptSets)
            {
                var new_svo = new SolvedOptionSet();
                new_svo.OptionSet = oSet;

                var cloud_svo = new SolvedOptionSet();
                cloud_svo.OptionSet = oSet;

                foreach (RevitLinkInstance rli in links)
                {
                    var elementDao = ElementDaoFactory.Create(rli);
                    var entityDao = elementDao.GetEntity(schemaDto);

                    if (!entityDao.IsValid()) { continue; }

                    // Link codes and set codes are compared case-insensitively.
                    if (entityDao.Get<string>("OptionSetCode").ToLower()
                        != oSet.Code.ToLower())
                    {
                        continue;
                    }

                    var rlt = (RevitLinkType)doc.GetElement(rli.GetTypeId());

                    bool isCloudRlt = false;
                    isCloudRlt = MasterSetTools.PathTypeIsCloudLink(rlt);

                    // A cloud link is added only when its document is loaded, because the model
                    // and project GUIDs come from that document. A local link is added even when
                    // unloaded, and FilterAndGroupLinkedDocumentViews then disables it.
                    if (isCloudRlt)
                    {
                        var rev = new RevitLinkModel(rlt, oSet, doc);

                        var oDoc = rli.GetLinkDocument();

                        if (oDoc != null)
                        {
                            var mpath = oDoc.GetCloudModelPath();
                            var oguid = mpath.GetModelGUID();
                            var modelGuid = oguid.ToString();

                            var nProj = mpath.GetProjectGUID();
                            var proj = nProj.ToString();

                            // Removes duplicates by model GUID, case-insensitively, so several
                            // instances of one model give one entry. The cast holds because only
                            // SolvedRevitCloudFile objects are added to cloud_svo.
                            var existing = cloud_svo.SolvedRevitFiles.Select(srf => (SolvedRevitCloudFile)srf)
                                .Where(srfTmp => srfTmp.ModelGuid.ToLower() == modelGuid.ToLower());

                            if (existing.Count() < 1)
                            {
                                var srf_cloud = new SolvedRevitCloudFile(proj, modelGuid, oDoc.PathName);
                                cloud_svo.SolvedRevitFiles.Add(srf_cloud);
                                FilterAndGroupLinkedDocumentViews(filterList, cAllView, cloud_svo, rli, srf_cloud);
                            }
                        }
                    }
                    else
                    {
                        // The local key is the link type's absolute path, made user-visible.
                        // Duplicates are removed by comparing full paths case-insensitively.
                        var lpath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt
                            .GetExternalFileReference().GetAbsolutePath());
                        var fi = new FileInfo(lpath);

                        var existing = new_svo.SolvedRevitFiles.Select(srf => (SolvedRevitLocalFile)srf)
                            .Where(srfTmp => srfTmp.FileInfo.FullName.ToLower() == fi.FullName.ToLower());

                        if (existing.Count() < 1)
                        {
                            var srf_cloud = new SolvedRevitLocalFile(fi);
                            new_svo.SolvedRevitFiles.Add(srf_cloud);
                            FilterAndGroupLinkedDocumentViews(filterList, cAllView, new_svo, rli, srf_cloud);
                        }
                    }
                }

                if (new_svo.SolvedRevitFiles.Count > 0) SolvedOptionSets.Add(new_svo);
                if (cloud_svo.SolvedRevitFiles.Count > 0) CloudSolvedOptionSets.Add(cloud_svo);
            }

            // Builds the master list as the union, by group name and view name, of the views in
            // all linked files, leaving out section and elevation groups.
            ViewGroups = new ObservableCollection<ViewGroup>();

            var allSets = new List<SolvedOptionSet>();
            allSets.AddRange(SolvedOptionSets);
            allSets.AddRange(CloudSolvedOptionSets);

            foreach (var sosv in allSets)
            {
                foreach (var srf in sosv.SolvedRevitFiles)
                {
                    var vgsTmp = srf.ViewGroups.Where(vgTmp => vgTmp.ViewType != ViewType.Section &&
                        vgTmp.ViewType != ViewType.Elevation)
                        .ToList();

                    foreach (var vg in vgsTmp)
                    {
                        foreach (var vm in vg.Views)
                        {
                            // Example: if two links both have "Level 1" in "Floor Plan", the
                            // master group "Floor Plan" gets one "Level 1" entry.
                            var resvgs = ViewGroups.Where(vgTmp => vgTmp.Name == vg.Name);
                            if (resvgs.Count() > 0)
                            {
                                var vg_tmp = resvgs.ElementAtOrDefault(0);
                                var tpvms = vg_tmp.Views.Where(vmTmp => vmTmp.View.Name == vm.View.Name);
                                if (tpvms.Count() < 1) vg_tmp.Views.Add(new ViewModel(vm.View));
                            }
                            else
                            {
                                var vg_tmp = new ViewGroup(vg.Name);
                                vg_tmp.Views.Add(new ViewModel(vm.View));
                                ViewGroups.Add(vg_tmp);
                            }
                        }
                    }
                }
            }

            // Adds the host's own non-template sections to the master list, grouped by the value
            // of their VIEW_FAMILY parameter.
            var vwColTmp = new FilteredElementCollector(doc);
            vwColTmp.OfClass(typeof(ViewSection));

            foreach (var view in vwColTmp)
            {
                var vw = (ViewSection)view;

                if (vw.IsTemplate) continue;

                var elementDao = ElementDaoFactory.Create(vw);
                // Sections that carry a valid MasterSetData entity are skipped.
                if (elementDao.GetEntity(schemaDto).IsValid()) continue;

                var resvgs = ViewGroups.Where(vgTmp => vgTmp.Name == vw.get_Parameter(BuiltInParameter.VIEW_FAMILY).AsString());
                if (resvgs.Count() > 0)
                {
                    var vg_tmp = resvgs.ElementAtOrDefault(0);
                    var tpvms = vg_tmp.Views.Where(vmTmp => vmTmp.View.Name == vw.get_Parameter(BuiltInParameter.VIEW_FAMILY).AsString());
                    if (tpvms.Count() < 1) vg_tmp.Views.Add(new ViewModel(vw));
                }
                else
                {
                    var vg_tmp = new ViewGroup(vw);
                    vg_tmp.Views.Add(new ViewModel(vw));
                    ViewGroups.Add(vg_tmp);
                }
            }

            // Refilters so that the filtered trees match the rebuilt sources.
            RefreshSolvedOptionSets();
        }

        /// <summary>
        /// Fills srf.ViewGroups with the views of the link's document, grouped by view family and
        /// sorted. A view is disabled when the host already has a view of the same type named with
        /// the option-set code suffix.
        /// </summary>
        private void FilterAndGroupLinkedDocumentViews(List<ElementFilter> filterList, FilteredElementCollector cAllView, SolvedOptionSet sost, 
            RevitLinkInstance rli, SolvedRevitFile srf)
        {
            Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(FilterAndGroupLinkedDocumentViews)}");

            var oDoc = rli.GetLinkDocument();

            // For an unloaded link the file is disabled, and its view groups are left as they
            // were.
            if (oDoc == null) { srf.IsEnabled = false; return; }
            
            var cVPs = new FilteredElementCollector(oDoc);
            cVPs.WherePasses(new LogicalOrFilter(filterList));
            var allvp = cVPs.Select(v => (View)v).ToList();

            // Keeps only non-template views whose OwnerViewId is invalid.
            var vps = allvp
                .Where(v => v.IsTemplate == false)
                .Where(v => v.OwnerViewId == ElementId.InvalidElementId).ToList();

            var vgs = new List<ViewGroup>();

            foreach (View vv in vps)
            {
                var vm = new ViewModel(vv);

                // Example: linked plan "Level 1" in option set "A" is disabled if the host has a
                // plan named "Level 1-A".
                var ctp2 = cAllView.Select(vp => (View)vp)
                    .ToList()
                    .Where(vpTmp => vpTmp.ViewType == vv.ViewType &&
                        vpTmp.Name == (vv.Name + "-" + sost.OptionSet.Code))
                    .Count();
                if (ctp2 > 0) { vm.IsEnabled = false; }

                // Views are grouped by the value of their VIEW_FAMILY parameter; the first view
                // found with a new value creates its group.
                var existing = vgs.Where(vg => vg.Name == vv.get_Parameter(BuiltInParameter.VIEW_FAMILY).AsString());
                if (existing.Count() < 1)
                {
                    var new_vg = new ViewGroup(vv);
                    new_vg.Views.Add(vm);
                    vgs.Add(new_vg);
                }
                else
                {
                    existing.ElementAtOrDefault(0).Views.Add(vm);
                }
            }

            // Groups are sorted by name, and then the views inside each group are sorted by view
            // name.
            var orderedVGs = vgs.OrderBy(vg => vg.Name);
            srf.ViewGroups = new ObservableCollection<ViewGroup>(orderedVGs);

            foreach (var vg in srf.ViewGroups)
            {
                vg.Views = new ObservableCollection<ViewModel>(vg.Views.OrderBy(vm => vm.View.Name));
            }
        }

        #endregion
    }
}
