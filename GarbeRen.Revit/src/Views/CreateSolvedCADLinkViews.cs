/*
 * A WPF dialog inside Revit that lets the user narrow a list of solved option sets by option or
 * option set, and by exported view. The constructor reads option groups and option sets from the
 * project's spec XML and drops sets that have no folder under the solved-sets directory. It then
 * fills ViewGroups and SolvedOptionSets through the CAD-link data object. Every filter click
 * reruns RefreshSolvedOptionSets, which rebuilds SolvedOptionSetsFiltered from SolvedOptionSets.
 * Clicks inside that result list only change the rebuilt copies. Create_Click ends the dialog with
 * a true result.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Baml2006;
using System.Windows.Controls;
using System.Windows.Markup;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated()]
    public partial class CreateSolvedCADLinkViews : Window, IComponentConnector, IStyleConnector
    {
        /// <summary>
        /// Path of the spec XML from GarbeRenDefaults.GetGarbeRenXML. Option groups and option sets
        /// are read from it.
        /// </summary>
        private string lspecfile = "";
        private DirectoryInfo diProject;
        /// <summary>
        /// Project directory plus OptionSetsCategory. Each option set is expected to have a
        /// subfolder here named after its Code.
        /// </summary>
        private DirectoryInfo diSolvedSets;
        public static readonly DependencyProperty SolvedOptionSetsProperty = DependencyProperty.Register("SolvedOptionSets", typeof(ObservableCollection<SolvedOptionSet>), typeof(CreateSolvedCADLinkViews));
        public static readonly DependencyProperty SolvedOptionSetsFilteredProperty = DependencyProperty.Register("SolvedOptionSetsFiltered", typeof(ObservableCollection<SolvedOptionSet>), typeof(CreateSolvedCADLinkViews));
        public static readonly DependencyProperty OptionSetsProperty = DependencyProperty.Register("OptionSets", typeof(ObservableCollection<OptSet>), typeof(CreateSolvedCADLinkViews));
        public static readonly DependencyProperty OptGroupsProperty = DependencyProperty.Register("OptGroups", typeof(ObservableCollection<OptGroup>), typeof(CreateSolvedCADLinkViews));
        public static readonly DependencyProperty ViewGroupsProperty = DependencyProperty.Register("ViewGroups", typeof(ObservableCollection<ExportedViewGroup>), typeof(CreateSolvedCADLinkViews));
        /// <summary>
        /// Registered with a change callback, so every new value of the filter index rebuilds the
        /// filtered list at once.
        /// </summary>
        public static readonly DependencyProperty SelOptFilterIndexProperty = DependencyProperty.Register("SelOptFilterIndex", typeof(int), typeof(CreateSolvedCADLinkViews), new FrameworkPropertyMetadata(OnSelOptFilterIndexChanged));

        public ObservableCollection<SolvedOptionSet> SolvedOptionSets
        {
            get
            {
                return (ObservableCollection<SolvedOptionSet>)GetValue(SolvedOptionSetsProperty);
            }
            set
            {
                SetValue(SolvedOptionSetsProperty, value);
            }
        }

        public ObservableCollection<SolvedOptionSet> SolvedOptionSetsFiltered
        {
            get
            {
                return (ObservableCollection<SolvedOptionSet>)GetValue(SolvedOptionSetsFilteredProperty);
            }
            set
            {
                SetValue(SolvedOptionSetsFilteredProperty, value);
            }
        }

        public ObservableCollection<OptSet> OptionSets
        {
            get
            {
                return (ObservableCollection<OptSet>)GetValue(OptionSetsProperty);
            }
            set
            {
                SetValue(OptionSetsProperty, value);
            }
        }

        public ObservableCollection<OptGroup> OptGroups
        {
            get
            {
                return (ObservableCollection<OptGroup>)GetValue(OptGroupsProperty);
            }
            set
            {
                SetValue(OptGroupsProperty, value);
            }
        }

        public ObservableCollection<ExportedViewGroup> ViewGroups
        {
            get
            {
                return (ObservableCollection<ExportedViewGroup>)GetValue(ViewGroupsProperty);
            }
            set
            {
                SetValue(ViewGroupsProperty, value);
            }
        }
        /// <summary>
        /// The VB Conversions.ToInteger call unboxes the stored object into an int for the getter.
        /// </summary>
        public int SelOptFilterIndex
        {
            get
            {
                return Conversions.ToInteger(GetValue(SelOptFilterIndexProperty));
            }
            set
            {
                SetValue(SelOptFilterIndexProperty, value);
            }
        }
        /// <summary>
        /// Static because WPF property callbacks are static. The sender is cast back to the window
        /// so its own refresh can run.
        /// </summary>
        private static void OnSelOptFilterIndexChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            CreateSolvedCADLinkViews view = (CreateSolvedCADLinkViews)d;
            view.RefreshSolvedOptionSets();
        }

        /// <summary>
        /// Builds the first filtered list once the window and its bindings are live.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            RefreshSolvedOptionSets();
        }

        private void OptionSet_Click(object sender, RoutedEventArgs e)
        {
            RefreshSolvedOptionSets();
        }

        private void CheckAllOptSets_Click(object sender, RoutedEventArgs e)
        {
            CheckAllOptSets(true);
        }

        private void UncheckAllOptSets_Click(object sender, RoutedEventArgs e)
        {
            CheckAllOptSets(false);
        }

        /// <summary>
        /// Sets or clears IsSelected on every option set, then refreshes. This only changes the
        /// list while the filter index is 1.
        /// </summary>
        private void CheckAllOptSets(bool chk)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(CheckAllOptSets)}");
            foreach (OptSet os in OptionSets)
                os.IsSelected = chk;
            RefreshSolvedOptionSets();
        }

        /// <summary>
        /// Copies the group checkbox's IsSelected onto each OptSel in that group, so the group acts
        /// as a tri-state shortcut over its options.
        /// </summary>
        private void OptionGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(OptionGroup_Click)}");
            CheckBox chk = (CheckBox)sender;
            OptGroup og = (OptGroup)chk.DataContext;
            foreach (OptSel os in og.OptSels)
                os.IsSelected = og.IsSelected;
            RefreshSolvedOptionSets();
        }

        private void OptSel_Click(object sender, RoutedEventArgs e)
        {
            RefreshSolvedOptionSets();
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
        /// OptGroup.SelAllOpts is applied to each group with the same flag before a single refresh.
        /// </summary>
        private void CheckAllOpts(bool chk)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(CheckAllOpts)}");
            foreach (OptGroup og in OptGroups)
                og.SelAllOpts(chk);
            RefreshSolvedOptionSets();
        }

        /// <summary>
        /// Copies the view group's IsChecked to its views through CheckAll, then refreshes, since
        /// view checks decide which views survive the filter.
        /// </summary>
        private void ExportedViewGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(ExportedViewGroup_Click)}");
            CheckBox chk = (CheckBox)sender;
            ExportedViewGroup evg = (ExportedViewGroup)chk.DataContext;
            evg.CheckAll(evg.IsChecked);
            RefreshSolvedOptionSets();
        }

        private void ExportedView_Click(object sender, RoutedEventArgs e)
        {
            RefreshSolvedOptionSets();
        }

        private void CheckAllViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(CheckAllViews_Click)}");
            foreach (ExportedViewGroup evg in ViewGroups)
                evg.CheckAll(true);
            RefreshSolvedOptionSets();
        }

        private void UncheckAllViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(UncheckAllViews_Click)}");
            foreach (ExportedViewGroup evg in ViewGroups)
                evg.CheckAll(false);
            RefreshSolvedOptionSets();
        }

        /// <summary>
        /// Acts on an item in the filtered result list and does not refresh. A refresh would
        /// replace these items with new ones built from SolvedOptionSets.
        /// </summary>
        private void SolvedOptionSet_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(SolvedOptionSet_Click)}");
            CheckBox chk = (CheckBox)sender;
            SolvedOptionSet sos = (SolvedOptionSet)chk.DataContext;
            sos.CheckAll(sos.IsChecked);
        }

        /// <summary>
        /// Same as SolvedOptionSet_Click but for one view group in the result list. No refresh, for
        /// the same reason.
        /// </summary>
        private void SolvedViewGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(SolvedViewGroup_Click)}");
            CheckBox chk = (CheckBox)sender;
            ExportedViewGroup evg = (ExportedViewGroup)chk.DataContext;
            evg.CheckAll(evg.IsChecked);
        }

        /// <summary>
        /// Only touches SolvedOptionSetsFiltered, so sets hidden by the current filters keep their
        /// state.
        /// </summary>
        private void CheckAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(CheckAll_Click)}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
                sos.CheckAll(true);
        }

        private void UncheckAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(UncheckAll_Click)}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
                sos.CheckAll(false);
        }

        /// <summary>
        /// Expand and collapse also go through SolvedOptionSetsFiltered only, leaving hidden sets
        /// as they were.
        /// </summary>
        private void ExpandAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(ExpandAll_Click)}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
                sos.ExpandAll(true);
        }

        private void CollapseAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(CollapseAll_Click)}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
                sos.ExpandAll(false);
        }

        /// <summary>
        /// With ShowDialog the caller receives true. Closing the window any other way leaves
        /// DialogResult unset.
        /// </summary>
        private void Create_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(Create_Click)}");
            DialogResult = true;
            Close();
        }

        /// <summary>
        /// Builds new SolvedOptionSet objects from SolvedOptionSets and never edits the source
        /// items. Each kept set shares its OptionSet, but gets new view groups holding Clone(true)
        /// copies of the matching views.
        /// </summary>
        private void RefreshSolvedOptionSets()
        {
            Logger.LogDebug($"{nameof(CreateSolvedCADLinkViews)}.{nameof(RefreshSolvedOptionSets)}");
            List<SolvedOptionSet> soses = new();
            foreach (SolvedOptionSet sosTmp in SolvedOptionSets)
            {
                // Index 0 filters by option. A set is kept if any of its OptSels has a Code equal
                // to a selected OptSel in any OptGroup. For example, a set with codes A and B is
                // kept when B is selected, even if A is not. With any index other than 0 or 1, no
                // option filter is applied.
                if (SelOptFilterIndex == 0)
                {
                    bool blnFound = false;
                    foreach (OptSel os in sosTmp.OptionSet.OptSels)
                    {
                        foreach (OptGroup og in OptGroups)
                        {
                            foreach (OptSel selOS in og.OptSels)
                            {
                                // CompareString with TextCompare false compares case-sensitively.
                                // Once blnFound is true it stays true, so later codes cannot undo
                                // a match.
                                if (Operators.CompareString(selOS.Code, os.Code, false) == 0 && selOS.IsSelected)
                                    blnFound = true;
                                if (blnFound) break;
                            }
                        }
                    }
                    if (!blnFound) continue;
                }
                else if (SelOptFilterIndex == 1)
                {
                    // Index 1 filters by option set. A set is kept only if OptionSets holds a
                    // selected entry whose Code equals this set's OptionSet.Code.
                    var oses = OptionSets.Where((ost) => Operators.CompareString(ost.Code, sosTmp.OptionSet.Code, false) == 0 && ost.IsSelected);
                    if (oses.Count() < 1) continue;
                }
                List<ExportedViewGroup> evgs = new();
                foreach (ExportedViewGroup evg in sosTmp.ExportedViewGroups)
                {
                    // The new group takes only the ViewType. Views are added to it only when a
                    // ViewGroups entry has the same Name and holds a checked view with the same
                    // ViewName.
                    ExportedViewGroup evgNew = new ExportedViewGroup(evg.ViewType);
                    foreach (ExportedView evTmp in evg.ExportedViews)
                    {
                        foreach (ExportedViewGroup evgTmp in ViewGroups)
                        {
                            if (Operators.CompareString(evgTmp.Name, evg.Name, false) == 0)
                            {
                                // One source view can be added once for each ViewGroups entry that
                                // shares the group Name and has a checked match.
                                var evsTmp = evgTmp.ExportedViews.Where((ev) => Operators.CompareString(ev.ViewName, evTmp.ViewName, false) == 0 && ev.IsChecked);
                                if (evsTmp.Count() > 0)
                                    evgNew.ExportedViews.Add(evTmp.Clone(true));
                            }
                        }
                    }
                    // Empty groups are dropped, and a set with no groups left is dropped too. So a
                    // set shows only if at least one of its views is checked.
                    if (evgNew.ExportedViews.Count > 0)
                        evgs.Add(evgNew);
                }
                if (evgs.Count > 0)
                {
                    SolvedOptionSet soNew = new SolvedOptionSet();
                    soNew.OptionSet = sosTmp.OptionSet;
                    soNew.ExportedViewGroups = new ObservableCollection<ExportedViewGroup>(evgs);
                    soses.Add(soNew);
                }
            }
            // Assigning a new collection, not clearing the old one, updates the bound list through
            // the dependency property.
            SolvedOptionSetsFiltered = new ObservableCollection<SolvedOptionSet>(soses);
        }

        /// <summary>
        /// The order matters. ViewGroups and SolvedOptionSets must exist before DataContext is set
        /// and before Window_Loaded runs its first refresh.
        /// </summary>
        public CreateSolvedCADLinkViews(Document doc) : base()
        {
            // This call is required by the designer.
            InitializeComponent();

            // Add any initialization after the InitializeComponent() call.
            FilteredElementCollector collector = new FilteredElementCollector(doc);
            // OfClass narrows the same collector in place, so the collector passed on later holds
            // only ViewPlan elements.
            collector.OfClass(typeof(ViewPlan));
#pragma warning disable CS8601 // Possible null reference assignment.
            lspecfile = GarbeRenDefaults.GetGarbeRenXML(doc);
#pragma warning restore CS8601 // Possible null reference assignment.
            diProject = GarbeRenDefaults.GetProjectDir(doc);
            diSolvedSets = new DirectoryInfo($"{diProject.FullName}\\{GarbeRenDefaults.OptionSetsCategory}");
            OptGroups = GarbeRenXml.GetOptGroups(lspecfile, null, null, true);
            ObservableCollection<OptSet> allOptSets = GarbeRenXml.GetOptSets(lspecfile);
            // OptionSets is a separate copy taken before pruning. The filter panel therefore lists
            // every set from the XML, while allOptSets is pruned below.
            OptionSets = new ObservableCollection<OptSet>(allOptSets);
            List<OptSet> removeOptionSets = new();
            // Sets to remove are collected first and removed afterwards, because removing from
            // allOptSets while enumerating it would throw.
            foreach (OptSet os in allOptSets)
            {
                DirectoryInfo diTmp = new($"{diSolvedSets.FullName}\\{os.Code}");
                if (!diTmp.Exists)
                    removeOptionSets.Add(os);
            }
            foreach (OptSet os in removeOptionSets)
                allOptSets.Remove(os);
            // Starts empty and is handed to GetViewGroupsForCADLink together with the pruned
            // option sets.
            SolvedOptionSets = new ObservableCollection<SolvedOptionSet>();
            var cadLinkViewsDAO = CreateSolvedCADLinkViewsFactory.Create();
            ViewGroups = cadLinkViewsDAO.GetViewGroupsForCADLink(collector, diSolvedSets, SolvedOptionSets, allOptSets);
            // Bindings in the XAML resolve against the window's own dependency properties.
            DataContext = this;

        }
    }
}
