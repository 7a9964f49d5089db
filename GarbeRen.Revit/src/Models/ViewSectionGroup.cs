/*
 * Named group holding ViewSectionModel items for a bound tree; the group itself carries only a
 * name and an expanded flag. Views is an ObservableCollection, so adding or removing sections
 * notifies bound controls without replacing the list.
 */
using System.Collections.ObjectModel;
using System.Windows;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit.Models
{
    public class ViewSectionGroup : DependencyObject
    {
        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ViewSectionGroup));
        public static DependencyProperty ViewsProperty = DependencyProperty.Register("Views", typeof(ObservableCollection<ViewSectionModel>), typeof(ViewSectionGroup));
        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ViewSectionGroup));

        public string Name
        {
            get => Conversions.ToString(GetValue(NameProperty));
            set => SetValue(NameProperty, value);
        }

        public ObservableCollection<ViewSectionModel> Views
        {
            get => (ObservableCollection<ViewSectionModel>)GetValue(ViewsProperty);
            set => SetValue(ViewsProperty, value);
        }

        public bool IsExpanded
        {
            get => Conversions.ToBoolean(GetValue(IsExpandedProperty));
            set => SetValue(IsExpandedProperty, value);
        }

        public ViewSectionGroup(string _name)
        {
            Name = _name;
            IsExpanded = true;
            // The list is created per instance here; a collection given as the registered default
            // value would be one object shared by every group.
            Views = new ObservableCollection<ViewSectionModel>();
        }
    }
}
