/*
 * Models one wall with per-view settings and a description as bindable dependency properties, and
 * finds an equivalent entry among entries already known to be distinct. FindDuplicate pairs views
 * by Revit view id and compares their check state and mode. When a document is passed,
 * OptionLabelTools.GroupInPlaceOptionLabels must also return true before a candidate is accepted.
 */
using Autodesk.Revit.DB;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class IntAutoDimWallOverride : ObjectOptBase
    {
        public static DependencyProperty WallProperty = DependencyProperty.Register("Wall", typeof(Wall), typeof(IntAutoDimWallOverride));

        public Wall Wall
        {
            get { return (Wall)GetValue(WallProperty); }
            set { SetValue(WallProperty, value); }
        }

        public static DependencyProperty ViewsProperty = DependencyProperty.Register("Views", typeof(ObservableCollection<ViewModel>), typeof(IntAutoDimWallOverride));

        public ObservableCollection<ViewModel> Views
        {
            get { return (ObservableCollection<ViewModel>)GetValue(ViewsProperty); }
            set { SetValue(ViewsProperty, value); }
        }

        public static DependencyProperty DescriptionProperty = DependencyProperty.Register("Description", typeof(string), typeof(IntAutoDimWallOverride));

        public string Description
        {
            get { return (string)GetValue(DescriptionProperty); }
            set { SetValue(DescriptionProperty, value); }
        }

        /// <summary>
        /// Returns the first entry in DistinctOpts whose wall has the same wall type and whose
        /// shared views agree, or null when none does. This.Elem and every candidate's Elem must be
        /// walls, or the casts throw.
        /// </summary>
        public IntAutoDimWallOverride FindDuplicate(List<IntAutoDimWallOverride> DistinctOpts, Document doc = null, GarbeRen.Common.Models.ProjectSettings ps = null)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallOverride)}.{nameof(FindDuplicate)}");

            if (ps == null)
                ps = new GarbeRen.Common.Models.ProjectSettings();

            var tmpWall = (Wall)Elem;

            foreach (var itm in DistinctOpts)
            {
                var w = (Wall)itm.Elem;

                if(w.WallType.Id.Value == tmpWall.WallType.Id.Value)
                {
                    bool match = true;

                    // Only views present in both lists are compared, so a view that appears in
                    // just one of them never prevents a match.
                    foreach (var v in itm.Views)
                    {
                        foreach (var tmpView in Views)
                        {
                            if(tmpView.View.Id.Value == v.View.Id.Value)
                            {
                                // A check-state difference counts only when both values are set:
                                // true against false fails, but true against null passes. The wall
                                // mode is compared in every case.
                                if((tmpView.IsChecked.HasValue && v.IsChecked.HasValue && tmpView.IsChecked != v.IsChecked) || tmpView.IntAutoDimWallMode.Value != v.IntAutoDimWallMode.Value)
                                    match = false;

                                break;
                            }
                        }

                        if (!match)
                            break;
                    }

                    if (match)
                    {
                        if(doc == null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, this.Elem, itm.Elem))
                            return itm;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Views and Elems start empty and Description blank. The element is stored both as Elem
        /// and, cast, as Wall, so passing a non-wall element throws here.
        /// </summary>
        public IntAutoDimWallOverride(Element _elem)
        {
            this.Elem = _elem;
            this.Wall = (Wall)_elem;
            this.Views = new ObservableCollection<ViewModel>();
            this.Elems = new ObservableCollection<Element>();
            this.Description = "";
        }
    }
}
