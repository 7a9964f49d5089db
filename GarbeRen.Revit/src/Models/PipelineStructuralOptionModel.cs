using System.Windows;
using ZENRERO.Pipeline.SharedLib;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// A structural option of the linked Pipeline house, as listed in the Pipeline option sync
    /// dialog: the option itself, its name and whether the user ticked it for import.
    /// </summary>
    public class PipelineStructuralOptionModel : DependencyObject
    {
        public static DependencyProperty PipelineOptProperty = DependencyProperty.Register("PipelineOpt", typeof(SharedStructuralOption), typeof(PipelineStructuralOptionModel));
        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(PipelineStructuralOptionModel));
        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(PipelineStructuralOptionModel));

        public SharedStructuralOption PipelineOpt
        {
            get { return (SharedStructuralOption)GetValue(PipelineOptProperty); }
            set { SetValue(PipelineOptProperty, value); }
        }

        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }

        public bool IsChecked
        {
            get { return (bool)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }
    }
}
