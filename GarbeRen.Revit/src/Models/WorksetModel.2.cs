/*
 * Pairs a Revit workset with a bindable rule string that starts empty.
 */
using System.Windows;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class WorksetModel : DependencyObject
    {

        public Workset Workset
        {
            get { return (Workset)GetValue(WorksetProperty); }
            set { SetValue(WorksetProperty, value); }
        }

        public static DependencyProperty WorksetProperty = DependencyProperty.Register("Workset", typeof(Workset), typeof(WorksetModel));

        public string Rule
        {
            get { return (string)GetValue(RuleProperty); }
            set { SetValue(RuleProperty, value); }
        }

        public static DependencyProperty RuleProperty = DependencyProperty.Register("Rule", typeof(string), typeof(WorksetModel));


        public WorksetModel(Document doc, Workset ws)
        {
            Workset = ws;
            // Rule starts as an empty string rather than null, so bound text and string operations
            // see "".
            Rule = "";
        }

    }
}
