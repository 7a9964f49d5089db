/*
 * Builds a three-level tree of drafting views for WPF. A sort group holds subsort groups, and each
 * subsort group holds ViewDraftingModel rows. Each row wraps one ViewDrafting with its sort and
 * subsort strings, taken through ProjectTools.GetSortOfViewBySortType, plus expand, search,
 * selection and error flags and a collection of detail bubbles. A parameterless row stands for an
 * entry with no view. Two equality comparers let rows or raw views be deduplicated, one by name
 * and id and the other by name alone.
 */
using Autodesk.Revit.DB;
using System.Windows;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// One row in the tree. Flags such as IsExpanded, IsMatchedSearch and IsSelected are plain
    /// bound state that the constructors only give starting values.
    /// </summary>
    public class ViewDraftingModel : DependencyObject
    {
        #region Properties
        /// <summary>
        /// Null only for rows built by the parameterless constructor.
        /// </summary>
        public ViewDrafting? ViewDrafting
        {
            get { return (ViewDrafting?)GetValue(ViewDraftingProperty); }
            set { SetValue(ViewDraftingProperty, value); }
        }
        public static DependencyProperty ViewDraftingProperty =
            DependencyProperty.Register(nameof(ViewDrafting), typeof(ViewDrafting), typeof(ViewDraftingModel));

        public string ViewDraftingName
        {
            get { return (string)GetValue(ViewDraftingNameProperty); }
            set { SetValue(ViewDraftingNameProperty, value); }
        }
        public static DependencyProperty ViewDraftingNameProperty =
            DependencyProperty.Register(nameof(ViewDraftingName), typeof(string), typeof(ViewDraftingModel));

        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }
        public static DependencyProperty IsExpandedProperty =
            DependencyProperty.Register(nameof(IsExpanded), typeof(bool), typeof(ViewDraftingModel));

        public string ViewSort
        {
            get { return (string)GetValue(ViewSortProperty); }
            set { SetValue(ViewSortProperty, value); }
        }
        public static readonly DependencyProperty ViewSortProperty =
            DependencyProperty.Register(nameof(ViewSort), typeof(string), typeof(ViewDraftingModel));

        public string ViewSubsort
        {
            get { return (string)GetValue(ViewSubsortProperty); }
            set { SetValue(ViewSubsortProperty, value); }
        }
        public static readonly DependencyProperty ViewSubsortProperty =
            DependencyProperty.Register(nameof(ViewSubsort), typeof(string), typeof(ViewDraftingModel));

        /// <summary>
        /// Back reference to the subsort group holding this row; neither constructor sets it.
        /// </summary>
        public ViewDraftingSubsortGroup ViewDraftingSubsortGroup
        {
            get { return (ViewDraftingSubsortGroup)GetValue(ViewDraftingSubsortGroupProperty); }
            set { SetValue(ViewDraftingSubsortGroupProperty, value); }
        }
        public static readonly DependencyProperty ViewDraftingSubsortGroupProperty =
            DependencyProperty.Register(nameof(ViewDraftingSubsortGroup), typeof(ViewDraftingSubsortGroup), typeof(ViewDraftingModel));

        /// <summary>
        /// True for rows built from a view, and left at the default false for empty rows.
        /// </summary>
        public bool IsMatchedSearch
        {
            get { return (bool)GetValue(IsMatchedSearchProperty); }
            set { SetValue(IsMatchedSearchProperty, value); }
        }
        public static DependencyProperty IsMatchedSearchProperty =
            DependencyProperty.Register(nameof(IsMatchedSearch), typeof(bool), typeof(ViewDraftingModel));

        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }
        public static DependencyProperty IsSelectedProperty =
            DependencyProperty.Register(nameof(IsSelected), typeof(bool), typeof(ViewDraftingModel));

        /// <summary>
        /// Only the parameterless constructor creates this collection. Rows built from a view start
        /// with it null, so callers must assign a collection before adding bubbles.
        /// </summary>
        public ObservableCollection<DetailBubbleModel> DetailBubbles
        {
            get { return (ObservableCollection<DetailBubbleModel>)GetValue(DetailBubblesProperty); }
            set { SetValue(DetailBubblesProperty, value); }
        }
        public static DependencyProperty DetailBubblesProperty =
            DependencyProperty.Register(nameof(DetailBubbles), typeof(ObservableCollection<DetailBubbleModel>), typeof(ViewDraftingModel));

        /// <summary>
        /// HasErrors, Condition and IsEmpty are not set by either constructor, so they start at
        /// false, null and false.
        /// </summary>
        public bool HasErrors
        {
            get { return (bool)GetValue(HasErrorsProperty); }
            set { SetValue(HasErrorsProperty, value); }
        }
        public static DependencyProperty HasErrorsProperty =
            DependencyProperty.Register(nameof(HasErrors), typeof(bool), typeof(ViewDraftingModel));

        public string Condition
        {
            get { return (string)GetValue(ConditionProperty); }
            set { SetValue(ConditionProperty, value); }
        }
        public static DependencyProperty ConditionProperty =
            DependencyProperty.Register( nameof( Condition ), typeof( string ), typeof( ViewDraftingModel ) );

        public bool IsEmpty
        {
            get { return (bool)GetValue(IsEmptyProperty); }
            set { SetValue(IsEmptyProperty, value); }
        }
        public static DependencyProperty IsEmptyProperty =
            DependencyProperty.Register(nameof(IsEmpty), typeof(bool), typeof(ViewDraftingModel));
        #endregion

        /// <summary>
        /// Name and both sort strings are read from the view once here and do not follow later
        /// renames. DetailBubbles is left null.
        /// </summary>
        public ViewDraftingModel(ViewDrafting vd)
        {
            ViewDrafting = vd;
            ViewDraftingName = vd.Name;
            ViewSort = ProjectTools.GetSortOfViewBySortType(vd, SortType.ViewSort);
            ViewSubsort = ProjectTools.GetSortOfViewBySortType(vd, SortType.ViewSubsort);
            IsExpanded = true;
            IsMatchedSearch = true;
        }

        /// <summary>
        /// A row with no view. ViewSort and ViewSubsort stay null, IsMatchedSearch is false, and
        /// DetailBubbles starts as an empty collection.
        /// </summary>
        public ViewDraftingModel()
        {
            ViewDrafting = null;
            ViewDraftingName = "";
            IsExpanded = true;

            DetailBubbles = new ObservableCollection<DetailBubbleModel>();
        }
    }

    /// <summary>
    /// Two rows are equal when their names match and their view ids match. A row without a view
    /// counts as having InvalidElementId, so two empty rows both named "" are equal.
    /// </summary>
    public class ViewDraftingModelComparer : IEqualityComparer<ViewDraftingModel>
    {
        public bool Equals(ViewDraftingModel x, ViewDraftingModel y)
        {
            if (x.ViewDraftingName != y.ViewDraftingName)
                return false;
            // The null-conditional fallback keeps empty rows from throwing and gives them a shared
            // id to compare against.
            ElementId xId = x.ViewDrafting?.Id ?? ElementId.InvalidElementId;
            ElementId yId = y.ViewDrafting?.Id ?? ElementId.InvalidElementId;
            if (xId != yId)
                return false;
            return true;
        }

        /// <summary>
        /// Hashes only the id, which stays consistent with Equals: equal rows always share an id.
        /// Rows with the same id but different names collide in the hash yet still compare unequal.
        /// </summary>
        public int GetHashCode(ViewDraftingModel obj)
        {
            if (obj.ViewDrafting == null)
                return ElementId.InvalidElementId.GetHashCode();
            return obj.ViewDrafting.Id.GetHashCode();
        }
    }

    /// <summary>
    /// Treats two drafting views as equal whenever their names match, regardless of id. Both Equals
    /// and GetHashCode rely on Name, so they agree.
    /// </summary>
    public class ViewDraftingComparer : IEqualityComparer<ViewDrafting>
    {
        public bool Equals(ViewDrafting x, ViewDrafting y)
        {
            if (x.Name != y.Name)
                return false;
            return true;
        }
        public int GetHashCode(ViewDrafting obj)
        {
            return obj.Name.GetHashCode();
        }
    }


    /// <summary>
    /// Top tree level. It starts expanded with an empty list of subsort groups.
    /// </summary>
    public class ViewDraftingSortGroup : DependencyObject
    {
        #region Properties
        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }
        public static DependencyProperty NameProperty =
            DependencyProperty.Register(nameof(Name), typeof(string), typeof(ViewDraftingSortGroup));

        public ObservableCollection<ViewDraftingSubsortGroup> ViewDraftingSubsorts
        {
            get { return (ObservableCollection<ViewDraftingSubsortGroup>)GetValue(ViewDraftingSubsortsProperty); }
            set { SetValue(ViewDraftingSubsortsProperty, value); }
        }
        public static DependencyProperty ViewDraftingSubsortsProperty =
            DependencyProperty.Register(nameof(ViewDraftingSubsorts), typeof(ObservableCollection<ViewDraftingSubsortGroup>), typeof(ViewDraftingSortGroup));

        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }
        public static DependencyProperty IsExpandedProperty =
            DependencyProperty.Register(nameof(IsExpanded), typeof(bool), typeof(ViewDraftingSortGroup));
        #endregion

        public ViewDraftingSortGroup(string name)
        {
            Name = name;
            ViewDraftingSubsorts = new ObservableCollection<ViewDraftingSubsortGroup>();
            IsExpanded = true;
        }
    }

    /// <summary>
    /// Middle tree level holding the rows. It starts expanded with an empty DraftingViews
    /// collection.
    /// </summary>
    public class ViewDraftingSubsortGroup : DependencyObject
    {
        #region Properties
        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }
        public static DependencyProperty NameProperty =
            DependencyProperty.Register(nameof(Name), typeof(string), typeof(ViewDraftingSubsortGroup));

        public ObservableCollection<ViewDraftingModel> DraftingViews
        {
            get { return (ObservableCollection<ViewDraftingModel>)GetValue(DraftingViewsProperty); }
            set { SetValue(DraftingViewsProperty, value); }
        }
        public static DependencyProperty DraftingViewsProperty =
            DependencyProperty.Register(nameof(DraftingViews), typeof(ObservableCollection<ViewDraftingModel>), typeof(ViewDraftingSubsortGroup));

        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }
        public static DependencyProperty IsExpandedProperty =
            DependencyProperty.Register(nameof(IsExpanded), typeof(bool), typeof(ViewDraftingSubsortGroup));
        #endregion

        public ViewDraftingSubsortGroup(string name)
        {
            Name = name;
            DraftingViews = new ObservableCollection<ViewDraftingModel>();
            IsExpanded = true;
        }
    }
}
