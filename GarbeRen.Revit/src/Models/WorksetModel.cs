/*
 * Wraps a Revit Workset with an editable Rule string for binding. The constructor stores the
 * workset and starts Rule as empty text.
 */
using System.Windows;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit.Models
{
    public class WorksetModel : DependencyObject
    {
        public static DependencyProperty WorksetProperty = DependencyProperty.Register("Workset", typeof(Workset), typeof(WorksetModel));
        public static DependencyProperty RuleProperty = DependencyProperty.Register("Rule", typeof(string), typeof(WorksetModel));

        public Workset Workset
        {
            get => (Workset)GetValue(WorksetProperty);
            set => SetValue(WorksetProperty, value);
        }

        public string Rule
        {
            get => Conversions.ToString(GetValue(RuleProperty));
            set => SetValue(RuleProperty, value);
        }

        public WorksetModel(Document doc, Workset ws)
        {
            Workset = ws;
            // Without this assignment Rule would hold the unset default for a string property,
            // which is null; setting it to empty text gives readers a string from the start.
            Rule = "";
        }
    }
}
