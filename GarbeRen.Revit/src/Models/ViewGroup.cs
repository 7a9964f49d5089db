/*
 * Groups Revit views for a WPF tree, exposing the group's name, view type, child view models and
 * expand, check and select state as dependency properties that bindings can observe. A group is
 * built from a plain name or from a Revit View, and starts expanded, unchecked and with an empty
 * Views collection. CheckAllViews pushes one checked state down to the children.
 */
using Autodesk.Revit.DB;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class ViewGroup : DependencyObject
    {
        public static DependencyProperty NameProperty = DependencyProperty.Register(nameof(Name), typeof(string), typeof(ViewGroup));
        public static DependencyProperty ViewTypeProperty = DependencyProperty.Register(nameof(ViewType), typeof(ViewType), typeof(ViewGroup));
        /// <summary>
        /// No default value is registered here, so each constructor assigns the instance its own
        /// collection rather than sharing one through metadata.
        /// </summary>
        public static DependencyProperty ViewsProperty = DependencyProperty.Register(nameof(Views), typeof(ObservableCollection<ViewModel>), typeof(ViewGroup));
        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register(nameof(IsExpanded), typeof(bool), typeof(ViewGroup));
        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register(nameof(IsChecked), typeof(bool?), typeof(ViewGroup));
        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register(nameof(IsSelected), typeof(bool), typeof(ViewGroup));

        public string Name
        {
            get => (string)GetValue(NameProperty);
            set => SetValue(NameProperty, value);
        }
        public ViewType ViewType
        {
            get => (ViewType)GetValue(ViewTypeProperty);
            set => SetValue(ViewTypeProperty, value);
        }
        public ObservableCollection<ViewModel> Views
        {
            get => (ObservableCollection<ViewModel>)GetValue(ViewsProperty);
            set => SetValue(ViewsProperty, value);
        }

        public bool IsExpanded
        {
            get => (bool)GetValue(IsExpandedProperty);
            set => SetValue(IsExpandedProperty, value);
        }

        public bool? IsChecked
        {
            get => (bool?)GetValue(IsCheckedProperty);
            set => SetValue(IsCheckedProperty, value);
        }

        public bool IsSelected
        {
            get => (bool)GetValue(IsSelectedProperty);
            set => SetValue(IsSelectedProperty, value);
        }

        public void CheckAllViews(bool @checked, bool PrimaryOn = false)
        {
            Logger.LogDebug($"{nameof(ViewGroup)}.{nameof(CheckAllViews)}", null);
            // Views is non-null after either constructor, and is null only if a caller assigns
            // null.
            foreach (ViewModel view in Views)
            {
                view.IsChecked = @checked;
                if (PrimaryOn && view.IsPrimarySolveView.GetValueOrDefault())
                {
                    view.IsChecked = true;
                }
            }
        }

        public ViewGroup(string _name)
        {
            Name = _name;
            IsExpanded = true;
            IsChecked = false;
            Views = new ObservableCollection<ViewModel>();
        }

        /// <summary>
        /// Name comes from the view's VIEW_NAME parameter. The name-only constructor leaves
        /// ViewType at its default instead.
        /// </summary>
        public ViewGroup(View _view)
        {
            Name = _view.get_Parameter(BuiltInParameter.VIEW_NAME).AsString();
            ViewType = _view.ViewType;
            IsExpanded = true;
            IsChecked = false;
            Views = new ObservableCollection<ViewModel>();
        }
    }
}
