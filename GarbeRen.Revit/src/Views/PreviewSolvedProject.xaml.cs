/*
 * Lists the document's views, grouped by view family in a tree, and shows the selected view in an
 * embedded Revit PreviewControl. Templates, browsers, schedules and any view holding master set
 * view data under the current or old schema are left out. The constructor builds and sorts the
 * groups, then picks the initial view: the view passed in if it was listed, otherwise the first
 * view of the first group. Setting SelView runs OnSelViewChanged, which disposes the previous
 * preview control in grd and adds a new one. Tree selection changes feed SelView, and
 * Window_Closed disposes the last control.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.Views
{
    public partial class PreviewSolvedProject : Window
    {
        public ObservableCollection<ViewGroup> ViewGroups
        {
            get { return (ObservableCollection<ViewGroup>)GetValue(ViewGroupsProperty); }
            set { SetValue(ViewGroupsProperty, value); }
        }

        public static readonly DependencyProperty ViewGroupsProperty =
            DependencyProperty.Register("ViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(PreviewSolvedProject));

        public ViewModel SelView
        {
            get { return (ViewModel)GetValue(SelViewProperty); }
            set { SetValue(SelViewProperty, value); }
        }

        /// <summary>
        /// The callback makes each change of SelView rebuild the preview; WPF only calls it when
        /// the value actually changes.
        /// </summary>
        public static readonly DependencyProperty SelViewProperty =
            DependencyProperty.Register("SelView", typeof(ViewModel), typeof(PreviewSolvedProject), new FrameworkPropertyMetadata(OnSelViewChanged));


        Document doc;
        string DefaultSaveAs;
        public string lspecfile;
        public List<OptSel> OptSels;

        public PreviewSolvedProject(string _lspecfile, Document _doc, View _view, List<OptSel> _OptSels)
        {
            InitializeComponent();
            lspecfile = _lspecfile;
            doc = _doc;
            OptSels = _OptSels;

            ShowViews = true;
            ViewGroups = new ObservableCollection<ViewGroup>();
            IEnumerable<View> views = new FilteredElementCollector(doc)
                            .OfClass(typeof(View))
                            .WhereElementIsNotElementType()
                            .Select(vTmp => vTmp as View)
                            .Where(vTmp => vTmp.IsTemplate == false
                                        && vTmp.ViewType != ViewType.ProjectBrowser
                                        && vTmp.ViewType != ViewType.SystemBrowser
                                        && vTmp.ViewType != ViewType.Schedule
                            );

            ViewModel selView = null;
            List<ViewGroup> vgs = new List<ViewGroup>();
            // The current schema is read once, outside the loop; the old schema is looked up only
            // for views where the current one yields no valid entity.
            var schema = SchemaProvider.MasterSetViewSchema();

            foreach (View view in views)
            {
                var dao = ElementDaoFactory.Create(view);
                var entity = dao.GetEntity(schema);
                if (!entity.IsValid())
                {
                    var oldSchema = SchemaProvider.MasterSetViewSchema_Old();
                    entity = dao.GetEntity(oldSchema);
                }
                if (entity.IsValid()) // check if the view is in the scope of master set views
                    continue; // do nothing if the data is stored in the view

                // Only views with no master set data reach this point.
                ViewModel vm = new ViewModel(view);
                // A view joins the first existing group whose Name equals its VIEW_FAMILY
                // parameter text; otherwise a new ViewGroup is built from this view.
                var vgs2 = vgs.Where(vgmTmp => vgmTmp.Name == view.get_Parameter(BuiltInParameter.VIEW_FAMILY).AsString());
                if (vgs2.Count() > 0)
                    vgs2.ElementAtOrDefault(0).Views.Add(vm);
                else
                {
                    ViewGroup vg = new ViewGroup(view);
                    vg.Views.Add(vm);
                    vgs.Add(vg);
                }

                // The passed-in view is preselected only if it survived every filter above;
                // otherwise selView stays null here.
                if (view.Id.Value == _view.Id.Value)
                    selView = vm;
            }

            foreach (ViewGroup vg in vgs)
            {
                // Sheets order by sheet number as text, then by name, so "A-10" sorts before
                // "A-2"; other groups order by name only. Each group gets a new sorted collection
                // instead of being sorted in place.
                if (vg.ViewType == ViewType.DrawingSheet)
                    vg.Views = new ObservableCollection<ViewModel>(vg.Views.OrderBy(vm => (vm.View as ViewSheet).SheetNumber).ThenBy(vm => vm.View.Name).ToList());
                else
                    vg.Views = new ObservableCollection<ViewModel>(vg.Views.OrderBy(vm => vm.View.Name).ToList());
            }

            ViewGroups = new ObservableCollection<ViewGroup>(vgs.OrderBy(vg => vg.Name).ToList());

            if (selView == null)
            {
                // With no listed views, ViewGroups[0] throws; the warning is logged and selView
                // stays null.
                try
                {
                    selView = ViewGroups[0].Views[0];
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }

            // If nothing could be chosen, SelView is never set and no preview control is created.
            if (selView != null)
            {
                // This assignment fires OnSelViewChanged, which creates the first preview;
                // IsSelected then marks the matching tree item.
                SelView = selView;
                SelView.IsSelected = true;
            }

            // Bindings resolve against the window itself, so they see ViewGroups, SelView and
            // ShowViews.
            DataContext = this;
            Focus();
        }

        private static void OnSelViewChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            PreviewSolvedProject w = (PreviewSolvedProject)d;

            try
            {
                //Previous view
                try
                {
                    // Assumes grd's only child is the preview control at index 0; a failed cast is
                    // logged, and a new control is still added.
                    if (w.grd.Children.Count > 0)
                    {
                        var previewControl = (Autodesk.Revit.UI.PreviewControl)w.grd.Children[0];
                        w.grd.Children.Remove(previewControl);
                        previewControl?.Dispose();
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }

                //Revit Preview Control in Winform does not Close itself automatically. Need to manually handling it after done with it.
                var p = new PreviewControl(w.doc, w.SelView.View.Id);
                // The new control becomes child 0 of grd, which the next selection change or
                // Window_Closed removes and disposes.
                w.grd.Children.Add(p);
            }
            catch (Exception ex)
            {
                // Any failure here, such as a null SelView, is logged and leaves the grid without
                // a new preview.
                Logger.LogWarning(ex);
            }
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Disposes the last preview control, since it does not release itself when the window
            // closes.
            if (grd.Children.Count > 0)
            {
                var previewControl = (Autodesk.Revit.UI.PreviewControl)grd.Children[0];
                grd.Children.Remove(previewControl);
                previewControl?.Dispose();
            }

            // to prevent memory leak, set data context to nothing
            DataContext = null;
        }

        private void Close_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(PreviewSolvedProject)}.{nameof(Close_Click)}");
            Close();
        }

        private void TreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            Logger.LogDebug($"{nameof(PreviewSolvedProject)}.{nameof(TreeView_SelectedItemChanged)}");
            // Finds the first view model marked IsSelected and stops there; selecting a group node
            // leaves SelView as it was.
            foreach (ViewGroup vg in ViewGroups)
                foreach (ViewModel vm in vg.Views)
                {
                    if (vm.IsSelected)
                    {
                        // SelView is replaced only when it is already set and differs, which
                        // avoids rebuilding the preview for the same view.
                        if (SelView != null)
                            if (!vm.Equals(SelView))
                                SelView = vm;

                        return;
                    }
                }
        }

        public static readonly DependencyProperty ShowViewsProperty =
            DependencyProperty.Register("ShowViews", typeof(bool), typeof(PreviewSolvedProject));

        public bool ShowViews
        {
            get { return (bool)GetValue(ShowViewsProperty); }
            set { SetValue(ShowViewsProperty, value); }
        }
    }
}
