/*
 * Models drafting views for a grouped WPF list in three levels: ViewDraftingSortGroup holds
 * ViewDraftingSubsortGroup items, which hold ViewDraftingModel items. Each model wraps one
 * ViewDrafting with its name, sort and subsort strings, and detail bubbles. It also carries UI
 * flags such as expanded, selected, matched by search and has errors. Sort and subsort values come
 * from ProjectTools.GetSortOfViewBySortType. Two equality comparers decide when two models, or two
 * views, count as the same: one by name and element id, the other by name alone.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using System.Windows.Controls;
using GarbeRen.Common.Models;
namespace GarbeRen.Revit.Models
{
    public class ViewDraftingModel : DependencyObject
    {
        /// <summary>
        /// Properties registered without metadata start at their type default until a constructor
        /// sets them. That means false for the bool flags and null for the strings, the view and
        /// the collections.
        /// </summary>
        public static DependencyProperty ViewDraftingProperty = DependencyProperty.Register("ViewDrafting", typeof(ViewDrafting), typeof(ViewDraftingModel));

        public static DependencyProperty ViewDraftingNameProperty = DependencyProperty.Register("ViewDraftingName", typeof(string), typeof(ViewDraftingModel));

        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ViewDraftingModel));

        public static readonly DependencyProperty ViewSortProperty = DependencyProperty.Register("ViewSort", typeof(string), typeof(ViewDraftingModel));

        public static readonly DependencyProperty ViewSubsortProperty =
            DependencyProperty.Register("ViewSubsort", typeof(string), typeof(ViewDraftingModel));

        #region SortGroup
        /// <summary>
        /// Back-link from a model to the subsort group holding it. Neither constructor sets it, so
        /// it stays null until it is assigned elsewhere.
        /// </summary>
        public ViewDraftingSubsortGroup ViewDraftingSubsortGroup
        { get { return (ViewDraftingSubsortGroup)GetValue(ViewDraftingSubsortGroupProperty); } set { SetValue(ViewDraftingSubsortGroupProperty, value); } }

        public static readonly DependencyProperty ViewDraftingSubsortGroupProperty =
            DependencyProperty.Register("ViewDraftingSubsortGroup", typeof(ViewDraftingSubsortGroup), typeof(ViewDraftingModel));
        #endregion

        /// <summary>
        /// Registered with typeof(Boolean), which is the same type as the bool used by the other
        /// flags.
        /// </summary>
        public static DependencyProperty IsMatchedSearchProperty =
            DependencyProperty.Register("IsMatchedSearch", typeof(Boolean), typeof(ViewDraftingModel));

        public static DependencyProperty IsSelectedProperty =
            DependencyProperty.Register("IsSelected", typeof(bool), typeof(ViewDraftingModel));

        /// <summary>
        /// Only the parameterless constructor creates this collection. A model built from a view
        /// has DetailBubbles null until one is assigned.
        /// </summary>
        public static DependencyProperty DetailBubblesProperty =
            DependencyProperty.Register("DetailBubbles", typeof(ObservableCollection<DetailBubbleModel>), typeof(ViewDraftingModel));

        #region HasErrorsProperty
        /// <summary>
        /// HasErrors, Condition and IsEmpty are set by neither constructor, so they start as false,
        /// null and false.
        /// </summary>
        public static DependencyProperty HasErrorsProperty =
                DependencyProperty.Register(
                "HasErrors",
                typeof(bool),
                typeof(ViewDraftingModel));
        #endregion

        public static DependencyProperty ConditionProperty =
            DependencyProperty.Register("Condition", typeof(string), typeof(ViewDraftingModel));
        public static DependencyProperty IsEmptyProperty =
            DependencyProperty.Register("IsEmpty", typeof(bool), typeof(ViewDraftingModel));
        #region Getters and Setters
        /// <summary>
        /// The comparers read this view's Id, so whether it is null changes how two models are
        /// judged equal.
        /// </summary>
        public ViewDrafting ViewDrafting
        {
            get { return (ViewDrafting)GetValue(ViewDraftingProperty); }
            set { SetValue(ViewDraftingProperty, value); }
        }

        public string ViewDraftingName
        {
            get { return (string)GetValue(ViewDraftingNameProperty); }
            set { SetValue(ViewDraftingNameProperty, value); }
        }

        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }
        public string ViewSort
        {
            get { return (string)GetValue(ViewSortProperty); }
            set { SetValue(ViewSortProperty, value); }
        }
        public string ViewSubsort
        {
            get { return (string)GetValue(ViewSubsortProperty); }
            set { SetValue(ViewSubsortProperty, value); }
        }
        public bool IsMatchedSearch
        {
            get { return (bool)GetValue(IsMatchedSearchProperty); }
            set { SetValue(IsMatchedSearchProperty, value); }
        }
        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }

        public ObservableCollection<DetailBubbleModel> DetailBubbles
        {
            get { return (ObservableCollection<DetailBubbleModel>)GetValue(DetailBubblesProperty); }
            set { SetValue(DetailBubblesProperty, value); }
        }

        public bool HasErrors
        {
            get { return (bool)GetValue(HasErrorsProperty); }
            set { SetValue(HasErrorsProperty, value); }
        }

        public string Condition
        {
            get { return (string)GetValue(ConditionProperty); }
            set { SetValue(ConditionProperty, value); }
        }
        public bool IsEmpty
        {
            get { return (bool)GetValue(IsEmptyProperty); }
            set { SetValue(IsEmptyProperty, value); }
        }
        #endregion
        /// <summary>
        /// Constructs a ViewDraftingModel instance from given drafting view.
        /// </summary>
        /// <param name="vd">Drafting view to wrap.</param>
        public ViewDraftingModel(ViewDrafting vd)
        {
            // vd must not be null, because its Name is read at once. IsExpanded and
            // IsMatchedSearch start true, so a new model counts as matching before any search
            // runs. IsSelected and HasErrors stay false.
            this.ViewDrafting = vd;
            this.ViewDraftingName = vd.Name;
            // Both levels are read from the view by the same tool, each with a different SortType.
            this.ViewSort = ProjectTools.GetSortOfViewBySortType(vd, SortType.ViewSort);
            this.ViewSubsort = ProjectTools.GetSortOfViewBySortType(vd, SortType.ViewSubsort);
            this.IsExpanded = true;
            this.IsMatchedSearch = true;
        }

        /// <summary>
        /// Default constructor.
        /// </summary>
        public ViewDraftingModel()
        {
            // Builds an empty placeholder with no view and an empty name. ViewSort, ViewSubsort
            // and IsMatchedSearch stay at their defaults of null, null and false.
            this.ViewDrafting = null;
            this.ViewDraftingName = "";
            this.IsExpanded = true;
            this.DetailBubbles = new ObservableCollection<DetailBubbleModel>();
        }
    }

    public class ViewDraftingModelComparer : IEqualityComparer<ViewDraftingModel>
    {
        public ViewDraftingModelComparer()
        { }
        /// <summary>
        /// When both models have a view, they are equal if the name and the element id both match.
        /// If either has no view, they are equal only when both lack one and the names match. For
        /// example, two placeholders named "" are equal, but a placeholder never equals a model
        /// that has a view.
        /// </summary>
        public bool Equals(ViewDraftingModel x, ViewDraftingModel y)
        {
            if (x.ViewDrafting == null || y.ViewDrafting == null)
                return x.ViewDraftingName == y.ViewDraftingName && x.ViewDrafting == y.ViewDrafting;
            return x.ViewDraftingName == y.ViewDraftingName && x.ViewDrafting.Id == y.ViewDrafting.Id;
        }
        public int GetHashCode(ViewDraftingModel obj)
        {
            // Hashes only the element id, or the hash of InvalidElementId when there is no view.
            // Equal models always get equal hashes, because Equals also requires matching ids or
            // both views null.
            return obj.ViewDrafting == null ? ElementId.InvalidElementId.GetHashCode() : obj.ViewDrafting.Id.GetHashCode();
        }
    }
    public class ViewDraftingComparer : IEqualityComparer<ViewDrafting>
    {
        public ViewDraftingComparer()
        { }
        public bool Equals(ViewDrafting x, ViewDrafting y)
        {
            // Views are equal by name alone, so two different views that share a name count as
            // one, for example in Distinct.
            return x.Name == y.Name;
        }
        public int GetHashCode(ViewDrafting obj)
        {
            // A null name hashes as the empty string. Two null names are also equal in Equals, so
            // they share a hash.
            return (obj.Name ?? "").GetHashCode();
        }
    }

    /// <summary>
    /// Top level of the grouping: a named group holding its subsort groups.
    /// </summary>
    public class ViewDraftingSortGroup : DependencyObject
    {
        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ViewDraftingSortGroup));

        public static DependencyProperty ViewDraftingSubsortsProperty =
            DependencyProperty.Register("ViewDraftingSubsorts", typeof(ObservableCollection<ViewDraftingSubsortGroup>), typeof(ViewDraftingSortGroup));
        #region IsExpanded

        /// <summary>
        /// The registered default is false, but the constructor sets it to true so that new groups
        /// start expanded.
        /// </summary>
        public static DependencyProperty IsExpandedProperty =
            DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ViewDraftingSortGroup));

        // Using a DependencyProperty as the backing store for //IsExpanded.  This enables animation, styling, binding, etc...

        #endregion //IsExpanded

        #region Getters and Setters

        /// <summary>
        /// Name of sort group.
        /// </summary>
        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }

        /// <summary>
        /// Subsort groups of this sort group.
        /// </summary>
        public ObservableCollection<ViewDraftingSubsortGroup> ViewDraftingSubsorts
        {
            get { return (ObservableCollection<ViewDraftingSubsortGroup>)GetValue(ViewDraftingSubsortsProperty); }
            set { SetValue(ViewDraftingSubsortsProperty, value); }
        }
        /// <summary>
        /// Indicates whether or not this sort group and its children are displayed expanded or collapsed.
        /// </summary>
        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }
        #endregion

        /// <summary>
        /// Overloaded constructor.
        /// </summary>
        /// <param name="name">Name of new group.</param>
        public ViewDraftingSortGroup(string name)
        {
            this.Name = name;
            this.ViewDraftingSubsorts = new ObservableCollection<ViewDraftingSubsortGroup>();
            IsExpanded = true;
        }
    }
    /// <summary>
    /// Second level of the grouping: a named group holding drafting view models.
    /// </summary>
    public class ViewDraftingSubsortGroup : DependencyObject
    {
        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ViewDraftingSubsortGroup));

        public static DependencyProperty DraftingViewsProperty =
            DependencyProperty.Register("DraftingViews", typeof(ObservableCollection<ViewDraftingModel>), typeof(ViewDraftingSubsortGroup));
        #region IsExpanded

        /// <summary>
        /// As with the sort group, the default is false and the constructor sets it to true.
        /// </summary>
        public static DependencyProperty IsExpandedProperty =
            DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ViewDraftingSubsortGroup));

        #endregion //IsExpanded

        #region Getters and Setters

        /// <summary>
        /// Name of sort group.
        /// </summary>
        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }

        /// <summary>
        /// Drafting views in this subsort group.
        /// </summary>
        public ObservableCollection<ViewDraftingModel> DraftingViews
        {
            get { return (ObservableCollection<ViewDraftingModel>)GetValue(DraftingViewsProperty); }
            set { SetValue(DraftingViewsProperty, value); }
        }
        /// <summary>
        /// Indicates whether or not this sort group and its children are displayed expanded or collapsed.
        /// </summary>
        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }
        #endregion

        /// <summary>
        /// Overloaded constructor.
        /// </summary>
        /// <param name="name">Name of new group.</param>
        public ViewDraftingSubsortGroup(string name)
        {
            this.Name = name;
            // Starts empty. Adding a model to this collection does not set that model's
            // ViewDraftingSubsortGroup back-link.
            this.DraftingViews = new ObservableCollection<ViewDraftingModel>();
            IsExpanded = true;
        }
    }
    
}
