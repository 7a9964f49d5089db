/*
 * Lists the document's views in a tree grouped by view family and shows the selected one in a
 * Revit preview control hosted in the grid grd. The constructor collects every non-template view
 * except project browser, system browser and schedule views, and skips any view carrying a valid
 * entity of the master-set schema, current or old. It then sorts the groups and their views and
 * picks the initial selection. Setting SelView, in code or from a tree selection, swaps the hosted
 * preview control. Closing the window disposes the last control.
 */
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.Views {
    public partial class PreviewSolvedProject : Window {

        private Document doc;
        private string DefaultSaveAs;

        public string lspecfile;
        public List<OptSel> OptSels;

        /// <summary>
        /// Replaced as a whole in the constructor once the groups are built and sorted.
        /// </summary>
        public static DependencyProperty ViewGroupsProperty = DependencyProperty.Register("ViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(PreviewSolvedProject));

        /// <summary>
        /// Every change runs OnSelViewChanged, which rebuilds the preview.
        /// </summary>
        public static DependencyProperty SelViewProperty = DependencyProperty.Register("SelView", typeof(ViewModel), typeof(PreviewSolvedProject), new FrameworkPropertyMetadata(OnSelViewChanged));

        public static DependencyProperty ShowViewsProperty = DependencyProperty.Register("ShowViews", typeof(bool), typeof(PreviewSolvedProject));

        public ObservableCollection<ViewGroup> ViewGroups {
            get { return (ObservableCollection<ViewGroup>)GetValue(ViewGroupsProperty); }
            set { SetValue(ViewGroupsProperty, value); }
        }
        public ViewModel SelView {
            get { return (ViewModel)GetValue(SelViewProperty); }
            set { SetValue(SelViewProperty, value); }
        }
        public bool ShowViews {
            get { return (bool)GetValue(ShowViewsProperty); }
            set { SetValue(ShowViewsProperty, value); }
        }

        /// <summary>
        /// Takes the child at index 0 of grd as the old PreviewControl, removes and disposes it,
        /// then hosts a new control for SelView's view. The inner try lets a failed cleanup still
        /// end with a new control added. The outer catch logs failures of the rebuild itself.
        /// </summary>
        private static void OnSelViewChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) {
            PreviewSolvedProject UserCtrl = (PreviewSolvedProject)d;
            // Clear it out every time u change the view to avoid revit crashes
            try {
                try {
                    if (UserCtrl.grd.Children.Count > 0) {
                        var PreviewCtrl = (PreviewControl)UserCtrl.grd.Children[0];
                        UserCtrl.grd.Children.Remove(PreviewCtrl);     // clear all children of grid results in revit crashes...
                        if (PreviewCtrl != null) PreviewCtrl.Dispose();
                    }
                } catch (Exception ex) {
                    Logger.LogWarning(ex);
                }
                // If SelView was set to null this throws and is only logged, leaving grd empty.
                var ctrl = new PreviewControl(UserCtrl.doc, UserCtrl.SelView.View.Id);
                UserCtrl.grd.Children.Add(ctrl);
            } catch (Exception ex) {
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Does the same removal and disposal as OnSelViewChanged so the last preview control is
        /// not left alive after the window closes.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e) {
            if (grd.Children.Count > 0) {
                var PreviewCtrl = (PreviewControl)grd.Children[0];
                grd.Children.Remove(PreviewCtrl);     // clear all children of grid results in revit crashes...
                if (PreviewCtrl != null) PreviewCtrl.Dispose();
            }
            DataContext = null;
        }

        private void Close_Click(object sender, RoutedEventArgs e) {
            Logger.LogDebug($"{nameof(PreviewSolvedProject)}.{nameof(Close_Click)}");
            Close();
        }

        /// <summary>
        /// Takes the first model flagged IsSelected across all groups and stops there. It assigns
        /// it only when SelView is already set and differs, so reselecting the same view does not
        /// rebuild the preview.
        /// </summary>
        private void TreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e) {
            Logger.LogDebug($"{nameof(PreviewSolvedProject)}.{nameof(TreeView_SelectedItemChanged)}");

            foreach (var vmg in this.ViewGroups) {
                foreach (var model in vmg.Views) {
                    if (model.IsSelected) {
                        if (SelView != null && !model.Equals(SelView))
                            SelView = model;
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// _view is the view to preselect, and it is matched by element id.
        /// </summary>
        public PreviewSolvedProject(string _lspecfile, Document _doc, View _view, List<OptSel> _OptSels) {
            InitializeComponent();

            lspecfile = _lspecfile;
            doc = _doc;
            OptSels = _OptSels;

            ShowViews = true;

            // Populate View Categories
            ViewGroups = new ObservableCollection<ViewGroup>();
            // WhereElementIsNotElementType drops view types, and the filter removes templates and
            // the browser and schedule views.
            var views = new FilteredElementCollector(doc).OfClass(typeof(View)).WhereElementIsNotElementType().Select(vTmp => (View)vTmp).Where(vTmp => !vTmp.IsTemplate && vTmp.ViewType != ViewType.ProjectBrowser && vTmp.ViewType != ViewType.SystemBrowser && vTmp.ViewType != ViewType.Schedule);
            ViewModel SelModel = null;
            List<ViewGroup> vghTypes = new List<ViewGroup>();

            SchemaDto s = SchemaProvider.MasterSetViewSchema();

            foreach (View vTmp in views) {
                IElementDao dao = ElementDaoFactory.Create(vTmp);
                IEntityDao entity = dao.GetEntity(s);
                if (!entity.IsValid()) {
                    // backward compatible
                    var oldSchema = SchemaProvider.MasterSetViewSchema_Old();
                    entity = dao.GetEntity(oldSchema);
                }
                // A view with a valid entity in either schema is left out of the tree entirely.
                if (entity.IsValid()) {
                    continue; // special views set
                } else {
                    ViewModel refView = new ViewModel(vTmp);
                    // A view joins an existing group when its VIEW_FAMILY string equals the group
                    // Name by ordinal comparison, with null treated as empty on both sides.
                    // Otherwise it starts a new group.
                    var filtered = vghTypes.Where(vgmTmp => string.CompareOrdinal(vgmTmp.Name ?? "", vTmp.get_Parameter(BuiltInParameter.VIEW_FAMILY).AsString() ?? "") == 0);
                    if (filtered.Count() > 0)
                        filtered.ElementAtOrDefault(0).Views.Add(refView);
                    else {
                        var newVGH = new ViewGroup(vTmp);
                        newVGH.Views.Add(refView);
                        vghTypes.Add(newVGH);
                    }


                    // If _view was one of the skipped views, SelModel stays null here.
                    if (vTmp.Id.Value == _view.Id.Value)
                        SelModel = refView;
                }
            }

            foreach (var vmg in vghTypes) {
                if (vmg.ViewType == ViewType.DrawingSheet) {
                    // In sheet groups the views are ordered by sheet number, then by name. In the
                    // other groups they are ordered by name only.
                    vmg.Views = new ObservableCollection<ViewModel>(vmg.Views.OrderBy(vm => (vm.View as ViewSheet).SheetNumber).ThenBy(vm => vm.View.Name).ToList());
                } else {
                    vmg.Views = new ObservableCollection<ViewModel>(vmg.Views.OrderBy(vm => vm.View.Name).ToList());
                }
            }
            // Groups are shown in order of Name.
            ViewGroups = new ObservableCollection<ViewGroup>(vghTypes.OrderBy(vg => vg.Name).ToList());

            if (SelModel == null) {
                // With no views at all, the indexer throws. The exception is logged and nothing is
                // selected.
                try {
                    SelModel = ViewGroups[0].Views[0];
                } catch (Exception ex) {
                    Logger.LogWarning(ex);
                }
            }
            if (SelModel != null) {
                // This assignment triggers OnSelViewChanged, which creates the first preview, and
                // IsSelected highlights the item in the tree.
                SelView = SelModel;
                SelView.IsSelected = true;
            }

            DataContext = this;
            Focus();
        }
    }
}
