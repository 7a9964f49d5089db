using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Dialog editing a batch property option (opened from the batch option browser): its name, the
    /// filters that pick the elements it applies to, and the property conditions set on them. The
    /// browser writes the option when the dialog returns true.
    /// </summary>
    public partial class EditBatchPropertyOpt : Window
    {
        public Document doc;
        public string lspecFile;

        public static readonly DependencyProperty EditOptProperty =
            DependencyProperty.Register("EditOpt", typeof(BatchPropertyOpt), typeof(EditBatchPropertyOpt));
        public BatchPropertyOpt EditOpt
        {
            get => (BatchPropertyOpt)GetValue(EditOptProperty);
            set => SetValue(EditOptProperty, value);
        }

        public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditBatchPropertyOpt));
        public string ErrorMessage
        {
            get => (string)GetValue(ErrorMessageProperty);
            set => SetValue(ErrorMessageProperty, value);
        }

        public EditBatchPropertyOpt()
        {
            InitializeComponent();
            DataContext = this;
        }

        private void btnAddFilter_Click(object sender, RoutedEventArgs e)
        {
            var filter = new BatchPropertyOptFilter(EditOpt);
            EditOpt.Filters.Add(filter);
            EditOpt.SelFilter = filter;
        }

        private void btnDelFilter_Click(object sender, RoutedEventArgs e)
        {
            if (EditOpt.SelFilter != null) EditOpt.Filters.Remove(EditOpt.SelFilter);
        }

        private void btnAddCond_Click(object sender, RoutedEventArgs e)
        {
            var cond = new PropertyOptCond(EditOpt.PropertyOpt, "");
            if (EditOpt.PropertyOpt.Properties.Count > 0) cond.SelProperty = EditOpt.PropertyOpt.Properties[0];
            EditOpt.PropertyOpt.Conditions.Add(cond);
            EditOpt.PropertyOpt.SelCond = cond;
        }

        private void btnDelCond_Click(object sender, RoutedEventArgs e)
        {
            if (EditOpt.PropertyOpt.SelCond != null) EditOpt.PropertyOpt.Conditions.Remove(EditOpt.PropertyOpt.SelCond);
        }

        /// <summary>
        /// Accepted once the option has a name and at least one condition with a property.
        /// </summary>
        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(EditOpt.Name))
                ErrorMessage = "Enter a name for the batch property option.";
            else if (!EditOpt.PropertyOpt.Conditions.Any(c => c.SelProperty != null))
                ErrorMessage = "Add a condition with a property.";
            else
                DialogResult = true;
        }
    }
}
