/*
 * Groups a wall with per-view settings so that walls sharing the same settings can be treated as
 * one option. The constructor ties the option to one wall element and starts with empty view and
 * element lists. Views holds one entry per view, each with a checked state and a wall mode.
 * FindDuplicate compares this option with already kept ones by wall type and these per-view
 * settings, and when given a document it also asks the option-label grouping whether the two
 * elements belong together.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
    public class IntAutoDimWallOverride : ObjectOptBase
    {

        public static DependencyProperty WallProperty = 
            DependencyProperty.Register("Wall", typeof(Wall), typeof(IntAutoDimWallOverride));

        public static DependencyProperty ViewsProperty = 
            DependencyProperty.Register("Views", typeof(ObservableCollection<ViewModel>), typeof(IntAutoDimWallOverride));

        public static DependencyProperty DescriptionProperty
        = DependencyProperty.Register("Description", typeof(string), typeof(IntAutoDimWallOverride));

        public Wall Wall
        {
            get { return (Wall)GetValue(WallProperty); }
            set { SetValue(WallProperty, value); }
        }
        public ObservableCollection<ViewModel> Views
        {
            get { return (ObservableCollection<ViewModel>)GetValue(ViewsProperty); }
            set { SetValue(ViewsProperty, value); }
        }
        public string Description
        {
            get
            {
                return Conversions.ToString(GetValue(DescriptionProperty));
            }
            set
            {
                SetValue(DescriptionProperty, value);
            }
        }

        /// <summary>
        /// Returns the first option in DistinctOpts whose wall has the same wall type id and whose
        /// views agree, or null if none does. For each candidate view, the first view here with the
        /// same view id is compared: checked states count only when both have a value, while wall
        /// modes must always match. Views present in only one list are skipped, so candidate view A
        /// (checked, mode M) against this view A (unset, mode M) counts as the same.
        /// </summary>
        public IntAutoDimWallOverride FindDuplicate(List<IntAutoDimWallOverride> DistinctOpts, Document doc = null, ProjectSettings ps = null)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallOverride)}.{nameof(FindDuplicate)}");
            ps ??= new ProjectSettings();
            Wall myWall = (Wall)Elem;
            foreach (IntAutoDimWallOverride opt in DistinctOpts)
            {
                Wall testWall = (Wall)opt.Elem;
                if (testWall.WallType.Id.Value == myWall.WallType.Id.Value)
                {
                    bool bSameConds = true;
                    foreach (ViewModel viewmodel in opt.Views)
                    {
                        foreach (var view in Views)
                        {
                            if (view.View.Id.Value == viewmodel.View.Id.Value)
                            {
                                if ((view.IsChecked.HasValue && viewmodel.IsChecked.HasValue && view.IsChecked.Value != viewmodel.IsChecked.Value) || view.IntAutoDimWallMode.Value != viewmodel.IntAutoDimWallMode.Value)
                                    bSameConds = false;
                                break;
                            }
                        }
                        if (!bSameConds)
                        {
                            break;
                        }
                    }
                    if (bSameConds)
                        if (doc == null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, opt.Elem))
                            return opt;
                }
            }
            return null;
        }
        public IntAutoDimWallOverride(Element _elem)
        {
            Elem = _elem;
            // Elem and Wall hold the same element; the cast throws unless _elem is a Wall or null.
            Wall = (Wall)_elem;
            Views = new ObservableCollection<ViewModel>();
            Elems = new ObservableCollection<Element>();
            Description = "";
        }
    }
}
