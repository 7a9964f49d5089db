/*
 * Wraps a Revit ExportPDFSettings element for binding, alongside its name. Unlike the DWG model,
 * an empty entry gets an empty name rather than a placeholder.
 */
using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class ExportPDFSettingsModel : DependencyObject
    {
        public static readonly DependencyProperty ExportPDFSettingsProperty = DependencyProperty.Register("ExportPDFSettings", typeof(ExportPDFSettings), typeof(ExportPDFSettingsModel));
        public static readonly DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ExportPDFSettingsModel));

        public ExportPDFSettings ExportPDFSettings
        {
            get
            {
                return (ExportPDFSettings)GetValue(ExportPDFSettingsProperty);
            }
            set
            {
                SetValue(ExportPDFSettingsProperty, value);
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

        /// <summary>
        /// Empty entry with no settings element and an empty name, usable as a blank choice in a
        /// list.
        /// </summary>
        public ExportPDFSettingsModel()
        {
            ExportPDFSettings = null;
            Name = "";
        }

        /// <summary>
        /// eps is dereferenced for its name, so it must be non-null; use the parameterless
        /// constructor for an empty entry.
        /// </summary>
        public ExportPDFSettingsModel(ExportPDFSettings eps)
        {
            this.ExportPDFSettings = eps;
            this.Name = eps.Name;
        }
    }
}
