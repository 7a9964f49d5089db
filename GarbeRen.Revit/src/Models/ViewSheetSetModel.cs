/*
 * Wraps a Revit ViewSheetSet together with its name for binding. The parameterless constructor
 * builds an entry with no set behind it and an empty name, so callers must check ViewSheetSet for
 * null before using it.
 */
using System.Windows;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit.Models
{
    public class ViewSheetSetModel : DependencyObject
    {
        public static DependencyProperty ViewSheetSetProperty = DependencyProperty.Register("ViewSheetSet", typeof(ViewSheetSet), typeof(ViewSheetSetModel));
        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ViewSheetSetModel));

        public ViewSheetSet ViewSheetSet
        {
            get
            {
                return (ViewSheetSet)GetValue(ViewSheetSetProperty);
            }

            set
            {
                SetValue(ViewSheetSetProperty, value);
            }
        }

        public string Name
        {
            get => (string)Conversions.ToString(GetValue(NameProperty));
            set => SetValue(NameProperty, value);
        }

        public ViewSheetSetModel()
        {
            // Null is set explicitly, which also matches the unregistered default; Name gets empty
            // text so readers never receive null.
            ViewSheetSet = null;
            Name = "";
        }

        public ViewSheetSetModel(ViewSheetSet vss)
        {
            ViewSheetSet = vss;
            // The name is copied once, so renaming the set later in Revit does not update this
            // entry.
            Name = vss.Name;
        }
    }
}
