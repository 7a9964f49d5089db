/*
 * Represents one linked Revit file as bindable dependency properties: its link type, a link type
 * model, PDF export settings, a rules string, original and new file paths and a checked flag. Both
 * constructors give every model property a fresh instance and every string property an empty
 * value, so after construction only RevitLinkType can be null.
 */
using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class LinkedFile : DependencyObject
    {
        public static DependencyProperty RevitLinkTypeProperty = DependencyProperty.Register("RevitLinkType", typeof(RevitLinkType), typeof(LinkedFile));

        public RevitLinkType RevitLinkType
        {
            get { return (RevitLinkType)GetValue(RevitLinkTypeProperty); }
            set { SetValue(RevitLinkTypeProperty, value); }
        }

        /// <summary>
        /// Registering with nameof keeps the registered name in step with the property if the
        /// property is renamed.
        /// </summary>
        public static DependencyProperty ExportPDFSettingsModelProperty = DependencyProperty.Register(nameof(ExportPDFSettingsModel), typeof(ExportPDFSettingsModel), typeof(LinkedFile));

        public ExportPDFSettingsModel ExportPDFSettingsModel
        {
            get { return (ExportPDFSettingsModel)GetValue(ExportPDFSettingsModelProperty); }
            set { SetValue(ExportPDFSettingsModelProperty, value); }
        }

        public static DependencyProperty RevitLinkModel2Property = DependencyProperty.Register("RevitLinkModel2", typeof(RevitLinkTypeModel), typeof(LinkedFile));

        public RevitLinkTypeModel RevitLinkModel2
        {
            get { return (RevitLinkTypeModel)GetValue(RevitLinkModel2Property); }
            set { SetValue(RevitLinkModel2Property, value); }
        }

        public static DependencyProperty RulesProperty = DependencyProperty.Register("Rules", typeof(string), typeof(LinkedFile));

        public string Rules
        {
            get { return (string)GetValue(RulesProperty); }
            set { SetValue(RulesProperty, value); }
        }

        public static DependencyProperty NewFilePathProperty = DependencyProperty.Register("NewFilePath", typeof(string), typeof(LinkedFile));

        public string NewFilePath
        {
            get { return (string)GetValue(NewFilePathProperty); }
            set { SetValue(NewFilePathProperty, value); }
        }

        public static DependencyProperty OriginalFilePathProperty = DependencyProperty.Register("OriginalFilePath", typeof(string), typeof(LinkedFile));

        public string OriginalFilePath
        {
            get { return (string)GetValue(OriginalFilePathProperty); }
            set { SetValue(OriginalFilePathProperty, value); }
        }

        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(LinkedFile));

        public bool IsChecked
        {
            get { return (bool)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }

        /// <summary>
        /// Creates an entry that has no link type yet and marks it checked, so the entry starts out
        /// selected.
        /// </summary>
        public LinkedFile()
        {
            IsChecked = true;
            RevitLinkModel2 = new RevitLinkTypeModel();
            RevitLinkType = null;
            Rules = "";
            OriginalFilePath = "";
            NewFilePath = "";
            ExportPDFSettingsModel = new ExportPDFSettingsModel();
        }

        /// <summary>
        /// Wraps an existing link type. IsChecked is not assigned here, so it keeps the registered
        /// bool default of false, not the true set by the parameterless constructor.
        /// </summary>
        public LinkedFile(RevitLinkType vss)
        {
            RevitLinkModel2 = new RevitLinkTypeModel();
            RevitLinkType = vss;
            Rules = "";
            OriginalFilePath = "";
            NewFilePath = "";
            ExportPDFSettingsModel = new ExportPDFSettingsModel();
        }
    }
}
