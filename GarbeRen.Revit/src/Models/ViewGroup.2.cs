namespace GarbeRen.Revit.Models
{
    using System;
    using System.Linq;
    using System.Collections.ObjectModel;
    using System.Windows;
    using Autodesk.Revit.DB;
    using GarbeRen.Logging;

    /// <summary>
    /// Metadata for a group of views
    /// </summary>
    public class ViewGroup : DependencyObject
    {
        /// <summary>
        /// Gets and sets the name of the view group.
        /// 
        /// MODEL BINDING
        /// </summary>
        public string Name
        {
            get { return (string)this.GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }
        /// <summary>
        /// Registered with no metadata, so Name defaults to null until a constructor assigns it.
        /// </summary>
        public static DependencyProperty NameProperty = DependencyProperty.Register(
            "Name",
            typeof(string),
            typeof(ViewGroup)
        );

        /// <summary>
        /// Gets and sets the view type for the group.
        /// 
        /// MODEL BINDING
        /// </summary>
        public ViewType ViewType
        {
            get { return (ViewType)this.GetValue(ViewTypeProperty); }
            set { SetValue(ViewTypeProperty, value); }
        }
        public static DependencyProperty ViewTypeProperty = DependencyProperty.Register(
            "ViewType",
            typeof(ViewType),
            typeof(ViewGroup)
        );

        /// <summary>
        /// Gets and sets the collection of views for this group.
        /// 
        /// MODEL BINDING
        /// </summary>
        public ObservableCollection<ViewModel> Views
        {
            get { return (ObservableCollection<ViewModel>)this.GetValue(ViewsProperty); }
            set { SetValue(ViewsProperty, value); }
        }
        public static DependencyProperty ViewsProperty = DependencyProperty.Register(
            "Views",
            typeof(ObservableCollection<ViewModel>),
            typeof(ViewGroup)
        );

        /// <summary>
        /// Gets and sets whether or not the group should appear expanded on the UI.
        /// 
        /// UI BINDING
        /// </summary>
        public Boolean IsExpanded
        {
            get { return (Boolean)this.GetValue(IsExpandedProperty); }
            set { this.SetValue(IsExpandedProperty, value); }
        }
        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register(
            "IsExpanded",
            typeof(Boolean),
            typeof(ViewGroup)
        );

        /// <summary>
        /// Gets and sets whether or not the group is checked on the UI.
        /// Can be set to null if the group contains a mix of checked and unchecked items.
        /// 
        /// UI BINDING
        /// </summary>
        public Boolean? IsChecked
        {
            get { return (Boolean?)this.GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }
        /// <summary>
        /// Registered as Boolean? so the mixed state of a three-state checkbox can be held as null.
        /// </summary>
        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register(
            "IsChecked",
            typeof(Boolean?),
            typeof(ViewGroup)
        );

        /// <summary>
        /// Gets and sets whether this group is selected on the UI.
        /// 
        /// UI BINDING
        /// </summary>
        public Boolean IsSelected
        {
            get { return (Boolean)this.GetValue(IsSelectedProperty); }
            set { this.SetValue(IsSelectedProperty, value); }
        }
        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register(
            "IsSelected",
            typeof(Boolean),
            typeof(ViewGroup));

        /// <summary>
        /// Checks all child views.
        /// </summary>
        public void CheckAllViews(bool @checked, bool PrimaryOn = false)
        {
            Logger.LogDebug($"{nameof(ViewGroup)}.{nameof(CheckAllViews)}");

            // Throws if Views has been set to null; both constructors assign an empty collection,
            // so this only happens if a caller replaces it with null.
            foreach (ViewModel viewModel in this.Views)
            {
                // Every view is first set to the requested state; the primary-solve override below
                // runs after it, so with PrimaryOn those views end checked even when unchecking
                // the rest.
                viewModel.IsChecked = @checked;

                // if 'PrimaryOn' is set to true and this is the primary solve view, set it to checked
                // this behavior is necessary to make sure the primary solve views are checked

                if (PrimaryOn && viewModel.IsPrimarySolveView == true)
                    viewModel.IsChecked = true;
            }
        }

        /// <summary>
        /// Create a ViewGroup with an empty view list.
        /// </summary>
        /// <param name="_name">The name of the group.</param>
        public ViewGroup(String _name)
        {
            Name = _name;
            // Groups start expanded so their views are visible in the tree without a click.
            IsExpanded = true;
            // Groups start fully unchecked rather than in the mixed (null) state, even though the
            // nullable type allows it.
            IsChecked = false;
            // A fresh collection per instance is needed because the dependency property has no
            // default value, so Views would otherwise be null.
            Views = new ObservableCollection<ViewModel>();
        }

        /// <summary>
        /// Create a view group with the _view as default.
        /// </summary>
        /// <param name="_view">View to create group from.</param>
        public ViewGroup(View _view)
        {
            // Name is taken from the view's VIEW_NAME parameter rather than the group type; if the
            // view lacks that parameter the lookup result is null and this line throws.
            Name = _view.get_Parameter(BuiltInParameter.VIEW_NAME).AsString();
            // Copying the view's type here is what ties the group to one ViewType; the name-only
            // constructor leaves ViewType at its registered default.
            ViewType = _view.ViewType;
            IsExpanded = true;
            IsChecked = false;
            Views = new ObservableCollection<ViewModel>();
        }
    }
}
