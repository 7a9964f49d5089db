/*
 * Wraps a Revit ExportDWGSettings element for binding and gives it a display name. The name comes
 * from the element when there is one, and a fixed bracketed placeholder is used when none is
 * supplied.
 */
using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class ExportDwgSetupModel : DependencyObject
    {
        public static readonly DependencyProperty ExportDWGSettingsProperty = DependencyProperty.Register("ExportDWGSettings", typeof(ExportDWGSettings), typeof(ExportDwgSetupModel));
        public static readonly DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ExportDwgSetupModel));

        public ExportDWGSettings ExportDWGSettings
        {
            get
            {
                return (ExportDWGSettings)GetValue(ExportDWGSettingsProperty);
            }
            set
            {
                SetValue(ExportDWGSettingsProperty, value);
            }
        }

        public string Name
        {
            get
            {
                return (string)GetValue(NameProperty);
            }
            set
            {
                SetValue(NameProperty, value);
            }
        }

        public ExportDwgSetupModel(ExportDWGSettings eds)
        {
            this.ExportDWGSettings = eds;
            // A null settings element is accepted here and shown with the in-session label instead
            // of a name. Only the wrapped element can be null; the name always ends up set.
            if ((object)this.ExportDWGSettings is not null)
                this.Name = eds.Name;
            else
                this.Name = "<in-session export setup>";
        }
    }
}
