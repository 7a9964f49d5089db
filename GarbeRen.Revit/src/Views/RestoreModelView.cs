/*
 * Builds a Revit panel that lists model groups and detail groups in two combo boxes. An optional
 * workset combo box narrows the model-group list, and closing any drop-down selects and shows the
 * chosen group in the active document. At construction it asks PreviewService for the groups it
 * reports as missed, records their ids, and adds them to the group list, which is then split by
 * category. A group's workset is read from the number in the last parentheses of its name, both to
 * build the workset list and to filter. Rows and the closed label for missed groups are painted
 * red and semi-bold, with painting retried on several events because item visuals may not exist
 * yet.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.SolveInPlace;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated()]
    public partial class RestoreModelView : StackPanel
    {
        public Autodesk.Revit.UI.UIApplication uiapp;
        public Document doc;
        public string lspecfile;
        /// <summary>
        /// Holds the ids (ElementId.Value) of the groups PreviewService reported as missed, and
        /// every painting routine looks here. It starts empty, so a lookup made before the
        /// constructor fills it finds nothing.
        /// </summary>
        private HashSet<long> _missedIdSet = new HashSet<long>();

        /// <summary>
        /// Holds every model group found. GetModelGroups points it at the same list as
        /// FilteredModelGroups, and picking a workset does not replace it, so it stays the source
        /// for workset filtering.
        /// </summary>
        public static readonly DependencyProperty ModelGroupsProperty = DependencyProperty.Register(nameof(ModelGroups), typeof(List<Group>), typeof(RestoreModelView));
        public List<Group> ModelGroups
        {
            get { return (List<Group>)GetValue(ModelGroupsProperty); }
            set { SetValue(ModelGroupsProperty, value); }
        }

        /// <summary>
        /// Holds the list currently shown in cbMG, and ShowFilteredGroups replaces it with a fresh
        /// list for each workset choice. The combo's ItemsSource is assigned from it by hand, so a
        /// new value only shows once it is reassigned.
        /// </summary>
        public static readonly DependencyProperty FilteredModelGroupsProperty = DependencyProperty.Register(nameof(FilteredModelGroups), typeof(List<Group>), typeof(RestoreModelView));
        public List<Group> FilteredModelGroups
        {
            get { return (List<Group>)GetValue(FilteredModelGroupsProperty); }
            set { SetValue(FilteredModelGroupsProperty, value); }
        }

        public static readonly DependencyProperty DetailModelGroupsProperty = DependencyProperty.Register(nameof(DetailModelGroups), typeof(List<Group>), typeof(RestoreModelView));
        public List<Group> DetailModelGroups
        {
            get { return (List<Group>)GetValue(DetailModelGroupsProperty); }
            set { SetValue(DetailModelGroupsProperty, value); }
        }

        /// <summary>
        /// Holds the worksets that at least one model group's name refers to, without duplicates.
        /// It is filled only for workshared documents.
        /// </summary>
        public static readonly DependencyProperty WorkSetsProperty = DependencyProperty.Register(nameof(WorkSets), typeof(List<Workset>), typeof(RestoreModelView));
        public List<Workset> WorkSets
        {
            get { return (List<Workset>)GetValue(WorkSetsProperty); }
            set { SetValue(WorkSetsProperty, value); }
        }

        /// <summary>
        /// InitializeComponent runs before the handlers are attached and before any combo box is
        /// touched, since cbWS, cbMG and cbDMG only exist after it.
        /// </summary>
        public RestoreModelView(GarbeRen.Revit.ViewModels.RestoreModelViewModel viewModel, Autodesk.Revit.UI.UIApplication ui, Document _doc)
        {
            DataContext = viewModel;
            uiapp = ui;
            doc = _doc;
            InitializeComponent();

            // Each combo box acts when its drop-down closes rather than on every selection change,
            // so the Revit selection changes only once the list is closed.
            cbWS.DropDownClosed += (sender, e) => ShowFilteredGroups();
            cbMG.DropDownClosed += (sender, e) => ShowGroup();
            cbDMG.DropDownClosed += (sender, e) => ShowDetailGroup();

            var groups = new List<Group>();
            // The empty list is handed to GetMissedGroups, and the missed groups are then appended
            // to it, so the lists built below include them.
            var missed = new GarbeRen.Revit.SolveInPlace.PreviewService().GetMissedGroups(doc, groups);
            _missedIdSet = new HashSet<long>(missed.Select(g => g.Id.Value));
            // This is queued on the dispatcher and runs after the constructor returns; the id set
            // is filled just above so the painting can find it.
            PaintEverythingDeferred();

            foreach (Group g in missed)
            {
                groups.Add(g);
            }

            if (missed.Count > 0)
            {
                MessageBox.Show("A Revit warning in the selected content prevented the Scope Box Preview from completing. Please inspect the model for overlapping geometry or joining issues. GarbeRen has created a duplicate of the impacted model group and highlighted it in red for reference. This duplicate can be ignored.");
            }

            WorkSets = new List<Workset>();
            ModelGroups = new List<Group>();
            DetailModelGroups = new List<Group>();
            // GetModelGroups must run before GetWorksets, because GetWorksets scans ModelGroups.
            GetModelGroups(groups);
            GetDetailGroups(groups);
            // Hide the workset combo box if not a workshared document.
            if (doc.IsWorkshared)
            {
                GetWorksets();
                cbWS.ItemsSource = WorkSets;
                spWorkSets.Visibility = Visibility.Visible;
            }
            else
            {
                spWorkSets.Visibility = Visibility.Collapsed;
            }

            // At first this is the full model-group list, since FilteredModelGroups and
            // ModelGroups are the same list until a workset is chosen.
            cbMG.ItemsSource = FilteredModelGroups;

            // Re-Paint itens while combo box is open (dropdown)
            this.PaintEverythingDeferred();
            // 1) Repaint when ItemContainers are regenerated (opening/filters/selection changes)
            this.cbMG.ItemContainerGenerator.StatusChanged += CbMG_StatusChanged;
            // 2) Repaint when dropdown opens
            this.cbMG.DropDownOpened += CbMG_DropDownOpened;
            // 3) Repaint selected text when selection changes
            this.cbMG.SelectionChanged += CbMG_SelectionChanged;

            cbDMG.ItemsSource = DetailModelGroups;
            TbHeader.Text = GarbeRen.Revit.Commands.GarbeRenAvailable.IsSIPMode;
        }

        #region Combobox content.

        /// <summary>
        /// Populates the use case with WorksetPreviews to be displayed in the 
        /// combobox
        /// </summary>
        private void GetWorksets()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(GetWorksets)}");

            FilteredWorksetCollector worksetCollector = new FilteredWorksetCollector(doc);
            IList<Workset> worksets = worksetCollector.ToWorksets();
            // Get worksets
            foreach (Group groupType in ModelGroups)
            {
                foreach (Workset workset in worksets)
                {
                    // Read the workset id from the parentheses in the group name.
                    int startIndex = groupType.Name.LastIndexOf("(");
                    // Despite its name, length is the index of the last ')'. For "Level 1 (42)",
                    // startIndex is 8 and length is 11, so Substring(9, 2) gives "42", which is
                    // compared with workset.Id.IntegerValue.
                    int length = groupType.Name.LastIndexOf(")");
                    if (startIndex > -1 && length > startIndex)
                    {
                        string worksetIdStr = groupType.Name.Substring(startIndex + 1, length - startIndex - 1);
                        // Names with no parseable number between the parentheses are skipped.
                        if (Int32.TryParse(worksetIdStr, out int id) && id == workset.Id.IntegerValue)
                        {
                            WorkSets.Add(workset);
                        }
                    }
                }
            }
            // Reduce the collection to only one element distinguished by the Id property.
            WorkSets = WorkSets.GroupBy(w => w.Id)
                            .Select(g => g.First())
                            .ToList();
        }

        /// <summary>
        /// Keeps only groups in the model group category and points both FilteredModelGroups and
        /// ModelGroups at the result. spModels is hidden when the result is empty.
        /// </summary>
        private void GetModelGroups(List<Group> groups)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(GetModelGroups)}");

            // Filter to keep only the Model Groups.
            FilteredModelGroups = groups
                .Where(g => g.Category.BuiltInCategory == BuiltInCategory.OST_IOSModelGroups)
                .ToList();

            ModelGroups = FilteredModelGroups;

            if (FilteredModelGroups.Count > 0)
                spModels.Visibility = Visibility.Visible;
            else
                spModels.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Works like GetModelGroups for the detail group category, with Distinct dropping repeated
        /// Group references. spDetails is hidden when the result is empty.
        /// </summary>
        private void GetDetailGroups(List<Group> groups)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(GetDetailGroups)}");

            // Filter to keep only the Detail Groups.
            DetailModelGroups = groups
                .Where(g => g.Category.BuiltInCategory == BuiltInCategory.OST_IOSDetailGroups)
                .Distinct()
                .ToList();

            if (DetailModelGroups.Count > 0)
                spDetails.Visibility = Visibility.Visible;
            else
                spDetails.Visibility = Visibility.Collapsed;
        }
        #endregion

        /// <summary>
        /// Repeats the ShowGroup steps for the current cbMG item on a double-click.
        /// </summary>
        private void cbMG_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(cbMG_MouseDoubleClick)}");

            object g = cbMG.SelectedItem;

            // select the model instance in the model
            var model = uiapp.ActiveUIDocument;
            object[] args = { g };
            bool[] argCopys = { true };
            NewLateBinding.LateCall(model, null, "ShowElements", args, null, null, argCopys, true);
            if (argCopys[0])
                g = args[0];
            List<ElementId> selection = new List<ElementId>();
            selection.Add((ElementId)NewLateBinding.LateGet(g, null, "Id", new object[0], null, null, null));

            // Add the model indirectly attached detail groups.
            foreach (ElementId id in (System.Collections.IEnumerable)NewLateBinding.LateGet(g, null, "GetAvailableAttachedDetailGroupTypeIds", new object[0], null, null, null))
            {
                selection.Add(id);
            }
            uiapp.ActiveUIDocument.Selection.SetElementIds(selection);
        }

        /// <summary>
        /// Rebuilds FilteredModelGroups from ModelGroups, keeping groups whose last-parenthesis
        /// number equals the chosen workset's Id.IntegerValue, which is read late-bound. It returns
        /// early when no workset is chosen.
        /// </summary>
        private void ShowFilteredGroups()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(ShowFilteredGroups)}");

            object sw = cbWS.SelectedItem;
            if (sw == null)
                return;

            // Get worksets
            FilteredModelGroups = new List<Group>();
            foreach (Group groupType in ModelGroups)
            {
                // Read the workset id from the parentheses in the group name.
                int startIndex = groupType.Name.LastIndexOf("(");
                int length = groupType.Name.LastIndexOf(")");
                if (startIndex > -1 && length > startIndex)
                {
                    string worksetIdStr = groupType.Name.Substring(startIndex + 1, length - startIndex - 1);
                    if (Int32.TryParse(worksetIdStr, out int id) && id == (int)NewLateBinding.LateGet(NewLateBinding.LateGet(sw, null, "Id", new object[0], null, null, null), null, "IntegerValue", new object[0], null, null, null))
                    {
                        FilteredModelGroups.Add(groupType);
                    }
                }
            }
            cbMG.ItemsSource = FilteredModelGroups;
            // Selecting the first item (null when the list is empty) raises SelectionChanged,
            // which repaints the closed label. The deferred call repaints again once the new
            // containers exist.
            cbMG.SelectedItem = FilteredModelGroups.FirstOrDefault();
            PaintEverythingDeferred();
        }

        /// <summary>
        /// Selects the cbMG group in Revit together with its attached detail group types, and
        /// returns early when nothing is selected.
        /// </summary>
        private void ShowGroup()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(ShowGroup)}");

            object g = cbMG.SelectedItem;
            if (g == null)
                return;

            // select the model instance in the model
            var model = uiapp.ActiveUIDocument;
            object[] args = { g };
            bool[] argCopys = { true };
            // ShowElements is called late-bound with the group as a by-ref argument. argCopys[0]
            // set to true asks for the argument to be copied back, and if it is still true
            // afterwards, g takes the value returned in args[0].
            NewLateBinding.LateCall(model, null, "ShowElements", args, null, null, argCopys, true);
            if (argCopys[0])
                g = args[0];
            List<ElementId> selection = new List<ElementId>();
            // The selection is the group's own Id plus the ids from
            // GetAvailableAttachedDetailGroupTypeIds, all resolved by member name at run time.
            selection.Add((ElementId)NewLateBinding.LateGet(g, null, "Id", new object[0], null, null, null));

            // Add the model indirectly attached detail groups.
            foreach (ElementId id in (System.Collections.IEnumerable)NewLateBinding.LateGet(g, null, "GetAvailableAttachedDetailGroupTypeIds", new object[0], null, null, null))
            {
                selection.Add(id);
            }
            uiapp.ActiveUIDocument.Selection.SetElementIds(selection);
        }

        /// <summary>
        /// Works like ShowGroup for cbDMG, but selects only the detail group's own Id, without
        /// attached types.
        /// </summary>
        private void ShowDetailGroup()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(ShowDetailGroup)}");

            object g = cbDMG.SelectedItem;
            if (g == null)
                return;

            // select the model instance in the model
            var model = uiapp.ActiveUIDocument;
            object[] args = { g };
            bool[] argCopys = { true };
            NewLateBinding.LateCall(model, null, "ShowElements", args, null, null, argCopys, true);
            if (argCopys[0])
                g = args[0];
            List<ElementId> selection = new List<ElementId>();
            selection.Add((ElementId)NewLateBinding.LateGet(g, null, "Id", new object[0], null, null, null));

            uiapp.ActiveUIDocument.Selection.SetElementIds(selection);
        }

        private void CbMG_StatusChanged(object sender, EventArgs e)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(CbMG_StatusChanged)}");

            // StatusChanged fires on every generator state change, but painting only works once
            // containers are generated.
            if (cbMG.ItemContainerGenerator.Status != System.Windows.Controls.Primitives.GeneratorStatus.ContainersGenerated)
                return;
            PaintDropdownItems();
        }

        private void CbMG_DropDownOpened(object sender, EventArgs e)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(CbMG_DropDownOpened)}");

            // The dropdown list might not have containers realized yet.
            PaintDropdownItems();
        }

        private void CbMG_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(CbMG_SelectionChanged)}");

            if (cbMG.IsDropDownOpen) PaintDropdownItems(); // keep dropdown list rows in sync
            PaintSelectedText();                  // keeps closed box label in sync
        }

        /// <summary>
        /// Tints one item TextBlock as it loads, using the Group in its DataContext, and leaves
        /// other contexts alone. This covers rows realized after PaintDropdownItems last ran.
        /// </summary>
        private void CbMG_ItemText_Loaded(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(CbMG_ItemText_Loaded)}");

            // Runs when each visual's content is (re)loaded — cheap to tint here
            if (!(sender is TextBlock tb)) return;
            if (!(tb.DataContext is Group g)) return;

            bool missed = _missedIdSet != null && _missedIdSet.Contains(g.Id.Value);
            if (missed)
            {
                tb.Foreground = Brushes.Red;
                tb.FontWeight = FontWeights.SemiBold;
            }
            else
            {
                // ClearValue drops only the local value, so the text falls back to its inherited
                // or styled colour and weight instead of a fixed one.
                tb.ClearValue(TextBlock.ForegroundProperty);
                tb.ClearValue(TextBlock.FontWeightProperty);
            }
        }

        private void PaintEverythingDeferred()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(PaintEverythingDeferred)}");

            // BeginInvoke returns at once and queues both paints, so they run after the current
            // code, such as the constructor or a filter change, has finished.
            Dispatcher.BeginInvoke((Action)(() =>
            {
                PaintSelectedText();   // closed combo
                PaintDropdownItems();  // dropdown list rows
            }), System.Windows.Threading.DispatcherPriority.Render);
        }

        private void PaintDropdownItems()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(PaintDropdownItems)}");

            if (this.cbMG == null || this.cbMG.Items == null) return;
            if (this.cbMG.ItemContainerGenerator.Status != System.Windows.Controls.Primitives.GeneratorStatus.ContainersGenerated)
                return; // wait for StatusChanged; we’ll be called again

            // Items and containers are matched by index. A row is skipped when either is missing
            // or its visual has no TextBlock yet.
            for (int i = 0; i < this.cbMG.Items.Count; i++)
            {
                Autodesk.Revit.DB.Group g = this.cbMG.Items[i] as Autodesk.Revit.DB.Group;
                System.Windows.Controls.ComboBoxItem cbi =
                    this.cbMG.ItemContainerGenerator.ContainerFromIndex(i) as System.Windows.Controls.ComboBoxItem;

                if (g == null || cbi == null)
                {
                    continue; // one or both not realized yet; will be handled on StatusChanged
                }

                // The first TextBlock found depth-first inside the ComboBoxItem is taken as the
                // row's label.
                TextBlock tbi = FindVisualChild<TextBlock>(cbi);

                if (tbi == null)
                {
                    continue; // visual not realized yet
                }

                bool missed = this._missedIdSet != null && this._missedIdSet.Contains(g.Id.Value);

                if (missed)
                {
                    tbi.Foreground = System.Windows.Media.Brushes.Red;
                    tbi.FontWeight = System.Windows.FontWeights.SemiBold;
                }
                else
                {
                    tbi.ClearValue(TextBlock.ForegroundProperty);
                    tbi.ClearValue(TextBlock.FontWeightProperty);
                }

                // Local values on the container are removed, so a label whose own values were just
                // cleared inherits the default rather than a value left on the row.
                cbi.ClearValue(System.Windows.Controls.Control.ForegroundProperty);
                cbi.ClearValue(System.Windows.Controls.Control.FontWeightProperty);
            }
        }

        /// <summary>
        /// Searches depth-first in pre-order: each child is tested before its descendants, and the
        /// first match in child order is returned. It returns null for a null parent or when
        /// nothing matches.
        /// </summary>
        private T FindVisualChild<T>(DependencyObject parent) where T : DependencyObject
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(FindVisualChild)}");

            if (parent == null) return null;
            int count = VisualTreeHelper.GetChildrenCount(parent);
            for (int i = 0; i < count; i++)
            {
                var child = VisualTreeHelper.GetChild(parent, i);
                if (child is T t) return t;
                var sub = FindVisualChild<T>(child);
                if (sub != null) return sub;
            }
            return null;
        }

        /// <summary>
        /// Tints the closed-box label for the selected group. It does nothing when the selection is
        /// not a Group or no TextBlock is realized yet.
        /// </summary>
        private void PaintSelectedText()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(PaintSelectedText)}");

            if (!(cbMG.SelectedItem is Group g)) return;
            // The first TextBlock in cbMG's own visual tree is taken as the text shown in the
            // closed box.
            var tb = FindVisualChild<TextBlock>(cbMG);
            if (tb == null) return;

            bool missed = _missedIdSet.Contains(g.Id.Value);
            if (missed)
            {
                tb.Foreground = Brushes.Red;
                tb.FontWeight = FontWeights.SemiBold;
            }
            else
            {
                tb.ClearValue(TextBlock.ForegroundProperty);
                tb.ClearValue(TextBlock.FontWeightProperty);
            }
        }
    }
}
