/*
 * Holds a Revit view sheet set as a bindable entry with a copy of its name. The parameterless
 * constructor makes an entry with no set and an empty name. Name is copied once and does not
 * follow later renames of the set.
 */
using System.Windows;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class ViewSheetSetModel : DependencyObject
    {

        public ViewSheetSet ViewSheetSet
        {
            get { return (ViewSheetSet)GetValue(ViewSheetSetProperty); }
            set { SetValue(ViewSheetSetProperty, value); }
        }

        public static DependencyProperty ViewSheetSetProperty = DependencyProperty.Register("ViewSheetSet", typeof(ViewSheetSet), typeof(ViewSheetSetModel));

        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }

        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ViewSheetSetModel));


        public ViewSheetSetModel()
        {
            // The resulting entry has no underlying set, so code that reads ViewSheetSet must
            // allow null.
            ViewSheetSet = null;
            Name = "";
        }

        public ViewSheetSetModel(ViewSheetSet vss)
        {
            ViewSheetSet = vss;
            Name = vss.Name;
        }

    }
}
