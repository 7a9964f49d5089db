/*
 * Builds a Revit panel that lists model groups, detail groups and, in workshared documents,
 * worksets, and lets the user pick a group to zoom to and select in the active view. The
 * constructor asks PreviewService for missed groups, adds them to the candidate list, splits that
 * list by category into model and detail lists, and derives worksets from the numbers in model
 * group names. Choosing a workset narrows the model-group combo box, and closing a group combo box
 * shows and selects that group in Revit. Missed groups are drawn red and semi-bold in the
 * model-group combo box by three painting paths that read the same id set: per-item template load,
 * a sweep over generated containers, and the closed box's selected text.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.SolveInPlace;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

#nullable disable

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated]
    public partial class RestoreModelView : StackPanel
    {

        /// <summary>
        /// Registered without metadata, so each property is null until the constructor assigns it;
        /// the combo boxes depend on these lists being replaced as a whole rather than edited in
        /// place.
        /// </summary>
        public static readonly DependencyProperty ModelGroupsProperty = DependencyProperty.Register("ModelGroups", typeof(List<Group>), typeof(RestoreModelView));
        public static readonly DependencyProperty FilteredModelGroupsProperty = DependencyProperty.Register("FilteredModelGroups", typeof(List<Group>), typeof(RestoreModelView));
        public static readonly DependencyProperty DetailModelGroupsProperty = DependencyProperty.Register("DetailModelGroups", typeof(List<Group>), typeof(RestoreModelView));
        public static readonly DependencyProperty WorkSetsProperty = DependencyProperty.Register("WorkSets", typeof(List<Workset>), typeof(RestoreModelView));

        public UIApplication uiapp;

        public Document doc;

        public string lspecfile;

        /// <summary>
        /// Holds the Id.Value of every group returned by GetMissedGroups; each painting method
        /// tests membership here to choose red or default styling.
        /// </summary>
        private HashSet<long> _missedIdSet;

        public List<Group> ModelGroups
        {
            get
            {
                return (List<Group>)GetValue(ModelGroupsProperty);
            }
            set
            {
                SetValue(ModelGroupsProperty, value);
            }
        }

        public List<Group> FilteredModelGroups
        {
            get
            {
                return (List<Group>)GetValue(FilteredModelGroupsProperty);
            }
            set
            {
                SetValue(FilteredModelGroupsProperty, value);
            }
        }

        public List<Group> DetailModelGroups
        {
            get
            {
                return (List<Group>)GetValue(DetailModelGroupsProperty);
            }
            set
            {
                SetValue(DetailModelGroupsProperty, value);
            }
        }

        public List<Workset> WorkSets
        {
            get
            {
                return (List<Workset>)GetValue(WorkSetsProperty);
            }
            set
            {
                SetValue(WorkSetsProperty, value);
            }
        }

        public RestoreModelView(RestoreModelViewModel viewModel, UIApplication ui, Document _doc)
        {
            _missedIdSet = new HashSet<long>();
            DataContext = viewModel;
            uiapp = ui;
            doc = _doc;
            InitializeComponent();

            PreviewService previewService = new PreviewService();
            List<Group> newGrps = new List<Group>();
            // newGrps is passed in empty; whatever it holds afterwards, the missed groups are
            // appended to it below, so they take part in the category split.
            List<Group> missedGroups = previewService.GetMissedGroups(doc, newGrps);
            // Rebuilds the set from the missed groups' ids, replacing the empty set created above.
            _missedIdSet = new HashSet<long>(missedGroups.Select(g => g.Id.Value));
            // Queued at Render priority, so it runs only after the constructor returns and the
            // combo box has its items; a second pass is queued again further down.
            PaintEverythingDeferred();
            foreach (Group grp in missedGroups)
            {
                newGrps.Add(grp);
            }


            // The message box is modal and blocks the constructor until dismissed, and it appears
            // only when at least one group was missed.
            if (missedGroups.Count > 0)
            {
                string info = "A Revit warning in the selected content prevented the Scope Box Preview from completing. " +
                    "Please inspect the model for overlapping geometry or joining issues. " +
                    "GarbeRen has created a duplicate of the impacted model group and highlighted it in red for reference. " +
                    "This duplicate can be ignored.";
                MessageBox.Show(info);
            }

            // Empty lists exist before the getters run so GetWorksets has a WorkSets list to add
            // to; GetModelGroups and GetDetailGroups replace the two group lists.
            WorkSets = new List<Workset>();
            ModelGroups = new List<Group>();
            DetailModelGroups = new List<Group>();

            // Model groups must be collected before GetWorksets, which reads ModelGroups to find
            // workset numbers.
            GetModelGroups(newGrps);
            GetDetailGroups(newGrps);
            if (doc.IsWorkshared)
            {
                GetWorksets();
                // Assigned after GetWorksets because that method replaces WorkSets with a
                // deduplicated list; binding earlier would show the old instance.
                cbWS.ItemsSource = WorkSets;
                spWorkSets.Visibility = Visibility.Visible;
            }
            else
            {
                spWorkSets.Visibility = Visibility.Collapsed;
            }
            // ItemsSource captures the current list instance, so later reassignments of
            // FilteredModelGroups do not reach the box until ItemsSource is set again, as
            // ShowFilteredGroups does.
            cbMG.ItemsSource = FilteredModelGroups;
            PaintEverythingDeferred();
            cbMG.ItemContainerGenerator.StatusChanged += CbMG_StatusChanged;
            cbMG.DropDownOpened += CbMG_DropDownOpened;
            cbMG.SelectionChanged += CbMG_SelectionChanged;
            cbDMG.ItemsSource = DetailModelGroups;
            TbHeader.Text = GarbeRenAvailable.IsSIPMode;
        }

        private void GetWorksets()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(GetWorksets)}");
            FilteredWorksetCollector worksetCollector = new FilteredWorksetCollector(doc);
            IList<Workset> worksets = worksetCollector.ToWorksets();
            // For every model group and every workset, the text between the last "(" and the last
            // ")" is parsed as an integer and compared with the workset's IntegerValue; for a name
            // like "Wall (123)" the substring is "123", so a workset with id 123 is added. Names
            // with no ")" after the "(" or with non-numeric text match nothing.
            foreach (Group grp in ModelGroups)
            {
                foreach (Workset workset in worksets)
                {
                    int i1 = grp.Name.LastIndexOf("(");
                    int i2 = grp.Name.LastIndexOf(")");
                    if (i1 > -1 && i2 > i1)
                    {
                        string wsId = grp.Name.Substring(i1 + 1, i2 - i1 - 1);
                        if (int.TryParse(wsId, out int id) && id == workset.Id.IntegerValue)
                            WorkSets.Add(workset);
                    }
                }
            }
            // Several groups can point to one workset, so duplicates are collapsed by Id, keeping
            // the first in group order.
            WorkSets = WorkSets.GroupBy(w => w.Id).Select(g => g.First()).ToList();
        }


        private void GetModelGroups(List<Group> groups)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(GetModelGroups)}");
            // model grps are in the parent categroy model and subcategory model group
            FilteredModelGroups = groups.Where(g => (long)g.Category.BuiltInCategory == -2000095L).ToList();
            // Both properties share one list instance here; ShowFilteredGroups later assigns a new
            // list to FilteredModelGroups, leaving ModelGroups as the full set to filter from.
            ModelGroups = FilteredModelGroups;
            // The model section is hidden when no group matches the category.
            if (FilteredModelGroups.Count > 0)
                spModels.Visibility = Visibility.Visible;
            else
            {
                spModels.Visibility = Visibility.Collapsed;
            }
        }

        private void GetDetailGroups(List<Group> groups)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(GetDetailGroups)}");
            // detail grps are in the parent categroy detail and subcategory model group
            DetailModelGroups = groups.Where(g => (long)g.Category.BuiltInCategory == -2000096L).Distinct().ToList();
            // Collapsed when no detail group is found, so an empty section never shows.
            if (DetailModelGroups.Count > 0)
                spDetails.Visibility = Visibility.Visible;
            else
            {
                spDetails.Visibility = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Filtering runs on every close, even when the workset selection did not change.
        /// </summary>
        private void cbWS_DropDownClosed(object sender, EventArgs e)
        {
            ShowFilteredGroups();
        }

        private void cbMG_DropDownClosed(object sender, EventArgs e)
        {
            ShowGroup();
        }

        private void cbDMG_DropDownClosed(object sender, EventArgs e)
        {
            ShowDetailGroup();
        }

        /// <summary>
        /// Same steps as ShowGroup: zooms to the group, then replaces the Revit selection with the
        /// group id plus the ids from GetAvailableAttachedDetailGroupTypeIds.
        /// </summary>
        private void cbMG_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(cbMG_MouseDoubleClick)}");
            Group selected = cbMG.SelectedItem as Group;
            if (selected == null)
                return;
            uiapp.ActiveUIDocument.ShowElements(selected);
            List<ElementId> newSelectionIds = new List<ElementId>();
            newSelectionIds.Add(selected.Id);
            foreach (ElementId elementId in selected.GetAvailableAttachedDetailGroupTypeIds())
            {
                newSelectionIds.Add(elementId);
            }
            uiapp.ActiveUIDocument.Selection.SetElementIds(newSelectionIds);
        }

        private void ShowFilteredGroups()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(ShowFilteredGroups)}");
            // The selected item is read as object and its Id.IntegerValue is fetched by late
            // binding; with nothing selected the current filter is kept.
            object wsdId = cbWS.SelectedItem;
            if (wsdId == null)
                return;
            // A new list rather than clearing the old one, because ModelGroups may still share the
            // old instance.
            FilteredModelGroups = new List<Group>();
            foreach (Group grp in ModelGroups)

            {
                int i1 = grp.Name.LastIndexOf("(");
                int i2 = grp.Name.LastIndexOf(")");
                if (i1 > -1 && i2 > i1)
                {
                    string wsId = grp.Name.Substring(i1 + 1, i2 - i1 - 1);
                    // Same name parsing as GetWorksets: a group stays only when its bracketed
                    // number equals the selected workset's IntegerValue.
                    if (int.TryParse(wsId, out int id) && Operators.ConditionalCompareObjectEqual(id, NewLateBinding.LateGet(NewLateBinding.LateGet(wsdId, null, "Id", new object[0], null, null, null), null, "IntegerValue", new object[0], null, null, null), false))
                        FilteredModelGroups.Add(grp);
                }
            }
            cbMG.ItemsSource = FilteredModelGroups;
            // Selects the first match, or clears the selection when nothing matched, then queues a
            // repaint for the new items.
            cbMG.SelectedItem = FilteredModelGroups.FirstOrDefault();
            PaintEverythingDeferred();
        }

        private void ShowGroup()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(ShowGroup)}");
            // Nothing happens in Revit when no group is selected.
            Group selected = cbMG.SelectedItem as Group;
            if (selected == null)
                return;
            uiapp.ActiveUIDocument.ShowElements(selected);
            List<ElementId> newSelectionIds = new List<ElementId>();
            newSelectionIds.Add(selected.Id);
            foreach (ElementId elementId in selected.GetAvailableAttachedDetailGroupTypeIds())
            {
                newSelectionIds.Add(elementId);
            }
            uiapp.ActiveUIDocument.Selection.SetElementIds(newSelectionIds);
        }

        /// <summary>
        /// Unlike ShowGroup, only the group's own id is put into the selection, with no attached
        /// ids.
        /// </summary>
        private void ShowDetailGroup()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(ShowDetailGroup)}");
            Group selected = cbDMG.SelectedItem as Group;
            if (selected == null)
                return;
            uiapp.ActiveUIDocument.ShowElements(selected);
            List<ElementId> newSelectionIds = new List<ElementId>();
            newSelectionIds.Add(selected.Id);
            uiapp.ActiveUIDocument.Selection.SetElementIds(newSelectionIds);
        }

        // Fires while the dropdown containers are being generated; repaints once they are ready.
        private void CbMG_StatusChanged(object sender, EventArgs e)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(CbMG_StatusChanged)}");
            // Containers can only be styled once the generator reports ContainersGenerated;
            // earlier statuses are ignored and the event fires again later.
            if (cbMG.ItemContainerGenerator.Status == GeneratorStatus.ContainersGenerated)
                PaintDropdownItems();
        }

        // Fires every time the drop-down opens.
        private void CbMG_DropDownOpened(object sender, EventArgs e)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(CbMG_DropDownOpened)}");
            // On the first open the containers may not exist yet, so PaintDropdownItems returns
            // early and CbMG_StatusChanged paints once they are generated.
            PaintDropdownItems();
        }

        private void CbMG_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(CbMG_SelectionChanged)}");
            // The open list is repainted only while it is visible; the closed box's text is
            // repainted on every selection change.
            if (cbMG.IsDropDownOpen) PaintDropdownItems();
            PaintSelectedText();
        }

        // Fires per item text when its template is loaded; marks missed groups red.
        private void CbMG_ItemText_Loaded(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(CbMG_ItemText_Loaded)}");
            // Only TextBlocks whose DataContext is a Group are styled; anything else is left
            // untouched.
            if (sender is not TextBlock tb || tb.DataContext is not Group grp)
                return;

            bool paint = _missedIdSet != null && _missedIdSet.Contains(grp.Id.Value);
            if (paint)
            {
                tb.Foreground = Brushes.Red;
                tb.FontWeight = FontWeights.SemiBold;
            }
            else
            {
                // Clearing instead of setting defaults lets a TextBlock that was painted red fall
                // back to its inherited or styled look.
                tb.ClearValue(TextBlock.ForegroundProperty);
                tb.ClearValue(TextBlock.FontWeightProperty);
            }
        }

        private void PaintEverythingDeferred()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(PaintEverythingDeferred)}");
            // Render priority queues the work behind pending layout so templates and containers
            // are likely to exist; both painters still return early if they do not.
            Dispatcher.BeginInvoke((Action)(() =>
            {
                PaintSelectedText();
                PaintDropdownItems();
            }), System.Windows.Threading.DispatcherPriority.Render);
        }

        // Brush any item whose container is currently materialized.
        private void PaintDropdownItems()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(PaintDropdownItems)}");
            if (cbMG == null || cbMG.Items == null)
                return;
            if (cbMG.ItemContainerGenerator.Status != GeneratorStatus.ContainersGenerated)
                return;

            // Only indices with a generated ComboBoxItem are painted; items without a container
            // are skipped here and can be styled by CbMG_ItemText_Loaded when their template
            // loads.
            for (int i = 0; i <= cbMG.Items.Count - 1; i = i + 1)
            {
                var dataItem = cbMG.Items[i] as Group;
                var container = cbMG.ItemContainerGenerator.ContainerFromIndex(i) as ComboBoxItem;
                if (dataItem == null || container == null)
                    continue;

                // Styles the first TextBlock found depth-first inside the container, so which text
                // is painted depends on the item template.
                TextBlock textBlock = FindVisualChild<TextBlock>(container);
                if (textBlock == null)
                    continue;

                bool paint = _missedIdSet != null && _missedIdSet.Contains(dataItem.Id.Value);
                if (paint)
                {
                    textBlock.Foreground = Brushes.Red;
                    textBlock.FontWeight = FontWeights.SemiBold;
                }
                else
                {
                    textBlock.ClearValue(TextBlock.ForegroundProperty);
                    textBlock.ClearValue(TextBlock.FontWeightProperty);
                }
                // Removes local values on the ComboBoxItem itself, so only the TextBlock carries
                // the missed-group styling.
                container.ClearValue(Control.ForegroundProperty);
                container.ClearValue(Control.FontWeightProperty);
            }
        }

        // Depth-first search of the visual tree for the first child of the requested type.
        private T FindVisualChild<T>(DependencyObject parent) where T : DependencyObject
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(FindVisualChild)}");
            if (parent == null)
                return null;

            int count = VisualTreeHelper.GetChildrenCount(parent);
            // Each child is tested before its own subtree is searched, so a deep match under child
            // 0 wins over a direct match at child 1; null comes back when no node matches.
            for (int i = 0; i <= count - 1; i = i + 1)
            {
                DependencyObject child = VisualTreeHelper.GetChild(parent, i);
                if (child is T typedChild)
                    return typedChild;

                T found = FindVisualChild<T>(child);
                if (found != null)
                    return found;
            }
            return null;
        }

        // Paint the selected-text TextBlock in the closed combo box.
        private void PaintSelectedText()
        {
            Logger.LogDebug($"{nameof(RestoreModelView)}.{nameof(PaintSelectedText)}");
            var grp = cbMG.SelectedItem as Group;
            if (grp == null)
                return;

            // Takes the first TextBlock found depth-first under cbMG as the text to style.
            var tb = FindVisualChild<TextBlock>(cbMG);
            if (tb == null)
                return;

            // No null check on the set: the constructor always assigns it before any paint is
            // queued.
            bool paint = _missedIdSet.Contains(grp.Id.Value);
            if (paint)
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
