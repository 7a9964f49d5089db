/*
 * A WPF dialog for picking solved option sets and their exported plan views for CAD link views in
 * a Revit document. The constructor reads option groups and option sets from the project's spec
 * XML, keeps only the option sets that have a folder under the solved-sets directory, and hands
 * them to a factory-made DAO together with the plan views and the empty SolvedOptionSets
 * collection. Each filter checkbox handler and each change of SelOptFilterIndex rebuilds
 * SolvedOptionSetsFiltered from SolvedOptionSets through RefreshSolvedOptionSets. The bulk check
 * and expand buttons act only on that filtered copy, and Create closes the dialog with
 * DialogResult true.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for CreateSolvedCADLinkViews.xaml
    /// </summary>
    public partial class CreateSolvedCADLinkViews : Window
    {
        /// <summary>
        /// Full list of solved sets; it is only read by the filter, never changed by it.
        /// </summary>
        public static readonly DependencyProperty SolvedOptionSetsProperty =
                               DependencyProperty.Register("SolvedOptionSets", typeof(ObservableCollection<SolvedOptionSet>), typeof(CreateSolvedCADLinkViews));

        /// <summary>
        /// Rebuilt and replaced as a whole on every refresh, so it never shares set or group
        /// objects with SolvedOptionSets.
        /// </summary>
        public static readonly DependencyProperty SolvedOptionSetsFilteredProperty =
                               DependencyProperty.Register("SolvedOptionSetsFiltered", typeof(ObservableCollection<SolvedOptionSet>), typeof(CreateSolvedCADLinkViews));

        public static readonly DependencyProperty OptionSetsProperty =
                               DependencyProperty.Register("OptionSets", typeof(ObservableCollection<Common.Models.OptSet>), typeof(CreateSolvedCADLinkViews));

        public static readonly DependencyProperty OptGroupsProperty =
                               DependencyProperty.Register("OptGroups", typeof(ObservableCollection<Common.Models.OptGroup>), typeof(CreateSolvedCADLinkViews));

        public static readonly DependencyProperty ViewGroupsProperty =
                               DependencyProperty.Register("ViewGroups", typeof(ObservableCollection<ExportedViewGroup>), typeof(CreateSolvedCADLinkViews));

        /// <summary>
        /// 0 filters by options checked in OptGroups, 1 by sets checked in OptionSets, and any
        /// other value applies only the view filter. No default is given, so it starts at 0;
        /// because the callback fires only on a real change, Window_Loaded does the first refresh.
        /// </summary>
        public static readonly DependencyProperty SelOptFilterIndexProperty =
                               DependencyProperty.Register("SelOptFilterIndex", typeof(int), typeof(CreateSolvedCADLinkViews),
                                                           new FrameworkPropertyMetadata(new PropertyChangedCallback(OnSelOptFilterIndexChanged)));

        /// <summary>
        /// Path to the spec XML, read once in the constructor and used for both option groups and
        /// option sets.
        /// </summary>
        private string lspecfile = "";
        private DirectoryInfo diProject;
        /// <summary>
        /// Parent folder whose subfolders, named by option set code, mark which option sets are
        /// solved.
        /// </summary>
        private DirectoryInfo diSolvedSets;

        public ObservableCollection<SolvedOptionSet> SolvedOptionSets
        {
            get { return (ObservableCollection<SolvedOptionSet>)GetValue(SolvedOptionSetsProperty); }
            set { SetValue(SolvedOptionSetsProperty, value); }
        }
        public ObservableCollection<SolvedOptionSet> SolvedOptionSetsFiltered
        {
            get { return (ObservableCollection<SolvedOptionSet>)GetValue(SolvedOptionSetsFilteredProperty); }
            set { SetValue(SolvedOptionSetsFilteredProperty, value); }
        }
        public ObservableCollection<Common.Models.OptSet> OptionSets
        {
            get { return (ObservableCollection<Common.Models.OptSet>)GetValue(OptionSetsProperty); }
            set { SetValue(OptionSetsProperty, value); }
        }

        public ObservableCollection<Common.Models.OptGroup> OptGroups
        {
            get { return (ObservableCollection<Common.Models.OptGroup>)GetValue(OptGroupsProperty); }
            set { SetValue(OptGroupsProperty, value); }
        }
        public ObservableCollection<ExportedViewGroup> ViewGroups
        {
            get { return (ObservableCollection<ExportedViewGroup>)GetValue(ViewGroupsProperty); }
            set { SetValue(ViewGroupsProperty, value); }
        }
        public int SelOptFilterIndex
        {
            get { return (int)GetValue(SelOptFilterIndexProperty); }
            set { SetValue(SelOptFilterIndexProperty, value); }
        }
        /// <summary>
        /// The callback is static, so it casts the owner back to the window to reach its instance
        /// filter.
        /// </summary>
        private static void OnSelOptFilterIndexChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            CreateSolvedCADLinkViews csclv = (CreateSolvedCADLinkViews)d;
            csclv.RefreshSolvedOptionSets();
        }
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // First build of the filtered list; the constructor has already filled
            // SolvedOptionSets by this point.
            RefreshSolvedOptionSets();
        }
        private void OptionSet_Click(object sender, RoutedEventArgs e)
        {
            // Refresh visible sets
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
        /// Sets every flag first and refreshes once at the end rather than once per set.
        /// </summary>
        private void CheckAllOptSets(bool chk)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            foreach (Common.Models.OptSet ost in OptionSets)
            {
                ost.IsSelected = chk;
            }
            RefreshSolvedOptionSets();
        }
        /// <summary>
        /// The group checkbox's DataContext is the OptGroup itself; its IsSelected is copied to
        /// each of its options before filtering.
        /// </summary>
        private void OptionGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            CheckBox chkBox = (CheckBox)sender;
            Common.Models.OptGroup group = (Common.Models.OptGroup)chkBox.DataContext;
            // Set all options to be same as group
            foreach (Common.Models.OptSel ops in group.OptSels)
            {
                ops.IsSelected = group.IsSelected;
            }
            // Refresh visible sets
            RefreshSolvedOptionSets();
        }
        private void OptSel_Click(object sender, RoutedEventArgs e)
        {
            // Refresh visible sets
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
        /// Each group changes its own options through SelAllOpts; one refresh follows for all
        /// groups.
        /// </summary>
        private void CheckAllOpts(bool chk)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            foreach (Common.Models.OptGroup opg in OptGroups)
            {
                opg.SelAllOpts(chk);
            }
            RefreshSolvedOptionSets();
        }
        /// <summary>
        /// Group checkbox in the view filter list; its checked state is pushed to every view in the
        /// group, and then the result is rebuilt.
        /// </summary>
        private void ExportedViewGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            CheckBox chkBox = (CheckBox)sender;
            ExportedViewGroup ev = (ExportedViewGroup)chkBox.DataContext;
            ev.CheckAll(ev.IsChecked);
            // Refresh visible sets
            RefreshSolvedOptionSets();
        }
        private void ExportedView_Click(object sender, RoutedEventArgs e)
        {
            // Refresh visible sets
            RefreshSolvedOptionSets();
        }
        private void CheckAllViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            foreach (ExportedViewGroup ev in ViewGroups)
            {
                ev.CheckAll(true);
            }
            RefreshSolvedOptionSets();
        }
        private void UncheckAllViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            foreach (ExportedViewGroup ev in ViewGroups)
            {
                ev.CheckAll(false);
            }
            RefreshSolvedOptionSets();
        }
        /// <summary>
        /// Acts on an item of the filtered result and does not refresh. These choices live on the
        /// rebuilt copies, so any later filter change creates new objects and drops them.
        /// </summary>
        private void SolvedOptionSet_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            CheckBox chkBox = (CheckBox)sender;
            SolvedOptionSet sos = (SolvedOptionSet)chkBox.DataContext;
            sos.CheckAll(sos.IsChecked);
        }
        /// <summary>
        /// Same as SolvedOptionSet_Click, but for a single view group inside a result set; no
        /// refresh, so the filter stays as it is.
        /// </summary>
        private void SolvedViewGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            CheckBox chkBox = (CheckBox)sender;
            ExportedViewGroup gro = (ExportedViewGroup)chkBox.DataContext;
            gro.CheckAll(gro.IsChecked);
        }
        /// <summary>
        /// Only sets that pass the current filter are touched; hidden sets in SolvedOptionSets keep
        /// their state.
        /// </summary>
        private void CheckAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
            {
                sos.CheckAll(true);
            }
        }
        private void UncheckAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
            {
                sos.CheckAll(false);
            }
        }
        private void ExpandAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
            {
                sos.ExpandAll(true);
            }
        }
        private void CollapseAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
            {
                sos.ExpandAll(false);
            }
        }
        /// <summary>
        /// Setting DialogResult on a modal window ends ShowDialog with true; the caller then reads
        /// the selection from the bound properties.
        /// </summary>
        private void Create_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            // Enable OK and exit this screen
            DialogResult = true;
            Close();
        }
        /// <summary>
        /// Builds new SolvedOptionSet objects that contain only the views passing both filters:
        /// first the option or set filter chosen by SelOptFilterIndex, then the view filter from
        /// ViewGroups, which applies in every mode.
        /// </summary>
        private void RefreshSolvedOptionSets()
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            List<SolvedOptionSet> solvedOptionSetsTmp = new List<SolvedOptionSet>();

            foreach (SolvedOptionSet sos in SolvedOptionSets)
            {
                // A set is kept if any of its option codes matches an option checked in any group.
                // For example, a set with codes A and B, where A is unchecked and B is checked, is
                // kept.
                if (SelOptFilterIndex == 0) // Selected in Options Sets
                {
                    bool selected = false;

                    // Is the set selected
                    foreach (Common.Models.OptSel os in sos.OptionSet.OptSels)
                    {
                        foreach (Common.Models.OptGroup opg in OptGroups)
                        {
                            foreach (Common.Models.OptSel o in opg.OptSels)
                            {
                                if (o.Code == os.Code && o.IsSelected) // Option of the set is selected
                                {
                                    selected = true;
                                    // The break leaves only the innermost loop; the outer loops
                                    // keep scanning, but selected cannot go back to false.
                                    break;
                                }
                            }
                        }
                    }

                    if (!selected)
                    {
                        continue;
                    }
                }
                else if (SelOptFilterIndex == 1) // Selected in Sets
                {
                    // A set is kept if any entry in OptionSets with the same Code is checked.
                    IEnumerable<Common.Models.OptSet> ostQ = OptionSets.Where(ost => ost.Code == sos.OptionSet.Code && ost.IsSelected);
                    if (ostQ.Count() < 1)
                    {
                        continue;
                    }
                }

                List<ExportedViewGroup> expViewGroups = new List<ExportedViewGroup>();

                foreach (ExportedViewGroup evg in sos.ExportedViewGroups)
                {
                    // The new group is built only from the view type; views are added below only
                    // when they pass the filter.
                    ExportedViewGroup evgTmp = new ExportedViewGroup(evg.ViewType);

                    foreach (ExportedView ev in evg.ExportedViews)
                    {
                        foreach (ExportedViewGroup evg2 in ViewGroups)
                        {
                            // Groups are matched by Name, and views by ViewName plus IsChecked. If
                            // two ViewGroups share a name and both have the view checked, the view
                            // is added twice.
                            if (evg2.Name == evg.Name)
                            {
                                IEnumerable<ExportedView> evQ = evg2.ExportedViews.Where(evTmp => evTmp.ViewName == ev.ViewName && evTmp.IsChecked);
                                if (evQ.Count() > 0)
                                {
                                    // Adds ev.Clone(true) rather than ev itself, so the result
                                    // holds separate view objects from SolvedOptionSets.
                                    evgTmp.ExportedViews.Add(ev.Clone(true));
                                }
                            }
                        }
                    }

                    // Groups with no surviving views are dropped; a set that ends up with no
                    // groups is dropped below.
                    if (evgTmp.ExportedViews.Count > 0)
                    {
                        expViewGroups.Add(evgTmp);
                    }
                }

                if (expViewGroups.Count > 0)
                {
                    // The new set shares the original OptionSet reference, but it has its own
                    // group collection.
                    SolvedOptionSet sosTmp = new SolvedOptionSet();
                    sosTmp.OptionSet = sos.OptionSet;
                    sosTmp.ExportedViewGroups = new ObservableCollection<ExportedViewGroup>(expViewGroups);
                    solvedOptionSetsTmp.Add(sosTmp);
                }
            }

            // Set list
            SolvedOptionSetsFiltered = new ObservableCollection<SolvedOptionSet>(solvedOptionSetsTmp);
        }
        /// <summary>
        /// Needs the active Revit document to locate the spec XML and the project folder, and to
        /// collect its plan views.
        /// </summary>
        public CreateSolvedCADLinkViews(Document doc)
        {
            InitializeComponent();

            // A collector of every ViewPlan in the document, passed to the DAO to produce view
            // groups.
            FilteredElementCollector fec = new FilteredElementCollector(doc)
                                                .OfClass(typeof(ViewPlan));

            // Get GarbeRen.XML
            lspecfile = GarbeRenDefaults.GetGarbeRenXML(doc);

            // Get project directory - to check for folders
            diProject = GarbeRenDefaults.GetProjectDir(doc);
            // The solved-sets folder is the project folder joined with the option sets category
            // name; each subfolder is expected to be named by an option set code.
            diSolvedSets = new DirectoryInfo($"{diProject.FullName}\\{Common.GarbeRenDefaults.OptionSetsCategory}");

            // Get option groups
            OptGroups = Common.GarbeRenXml.GetOptGroups(lspecfile, null, null, true);

            ObservableCollection<Common.Models.OptSet> optionSets = Common.GarbeRenXml.GetOptSets(lspecfile);
            // This copy is made before pruning, so the displayed OptionSets still lists sets that
            // have no folder; only the DAO receives the pruned list.
            OptionSets = new ObservableCollection<Common.Models.OptSet>(optionSets);

            List<Common.Models.OptSet> optionSetsToRem = new List<Common.Models.OptSet>();
            // Sets to drop are collected first and removed in a second loop, because removing from
            // a collection while enumerating it throws.
            foreach (Common.Models.OptSet ost in optionSets)
            {
                DirectoryInfo diOptSet = new DirectoryInfo($"{diSolvedSets.FullName}\\{ost.Code}");
                if (!diOptSet.Exists)
                {
                    optionSetsToRem.Add(ost);
                }
            }

            foreach (Common.Models.OptSet ost in optionSetsToRem)
            {
                optionSets.Remove(ost);
            }

            // Show solved option sets to allow users to choose
            SolvedOptionSets = new ObservableCollection<SolvedOptionSet>();
            // The DAO gets the empty SolvedOptionSets, the pruned option sets and the plan views.
            // It returns the view groups shown in the view filter list.
            ICreateSolvedCADLinkViewsDao csclvDao = CreateSolvedCADLinkViewsFactory.Create();
            ViewGroups = csclvDao.GetViewGroupsForCADLink(fec, diSolvedSets, SolvedOptionSets, optionSets);

            // Binding to the window itself lets the XAML reach these dependency properties by
            // name.
            DataContext = this;
        }
    }
}
