/*
 * Describes one linked Revit file for the UI as WPF dependency properties: the link type it stands
 * for, a link-type model, PDF export settings, rule text, the original and new file paths, and a
 * checked flag. Both constructors set every string to empty and create fresh model objects, so
 * each instance owns its own settings objects and bound strings start empty rather than null. Only
 * the parameterless constructor sets IsChecked to true; the one taking a RevitLinkType leaves it
 * at the registered default, false.
 */
using System.Windows;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
    public class LinkedFile : DependencyObject
    {
        public static DependencyProperty RevitLinkTypeProperty =
            DependencyProperty.Register("RevitLinkType", typeof(RevitLinkType), typeof(LinkedFile));

        public static DependencyProperty ExportPDFSettingsModelProperty =
            DependencyProperty.Register("ExportPDFSettingsModel", typeof(ExportPDFSettingsModel), typeof(LinkedFile));

        public static DependencyProperty RevitLinkModel2Property =
            DependencyProperty.Register("RevitLinkModel2", typeof(RevitLinkTypeModel), typeof(LinkedFile));

        public static DependencyProperty RulesProperty =
            DependencyProperty.Register("Rules", typeof(string), typeof(LinkedFile));

        public static DependencyProperty NewFilePathProperty
                    = DependencyProperty.Register("NewFilePath", typeof(string), typeof(LinkedFile));

        public static DependencyProperty OriginalFilePathProperty
            = DependencyProperty.Register("OriginalFilePath", typeof(string), typeof(LinkedFile));

        public static DependencyProperty IsCheckedProperty =
            DependencyProperty.Register("IsChecked", typeof(bool), typeof(LinkedFile));

        public RevitLinkType RevitLinkType
        {
            get
            {
                return (RevitLinkType)GetValue(RevitLinkTypeProperty);
            }

            set
            {
                SetValue(RevitLinkTypeProperty, value);
            }
        }

        /// <summary>
        /// Both constructors create a new instance here, so these export settings are never shared
        /// between two files.
        /// </summary>
        public ExportPDFSettingsModel ExportPDFSettingsModel
        {
            get
            {
                return (ExportPDFSettingsModel)GetValue(ExportPDFSettingsModelProperty);
            }

            set
            {
                SetValue(ExportPDFSettingsModelProperty, value);
            }
        }

        public RevitLinkTypeModel RevitLinkModel2
        {
            get
            {
                return (RevitLinkTypeModel)GetValue(RevitLinkModel2Property);
            }

            set
            {
                SetValue(RevitLinkModel2Property, value);
            }
        }

        public string Rules
        {
            get { return Conversions.ToString(GetValue(RulesProperty)); }
            set { SetValue(RulesProperty, value); }
        }

        public string NewFilePath
        {
            get
            {
                return Conversions.ToString(GetValue(NewFilePathProperty));
            }

            set
            {
                SetValue(NewFilePathProperty, value);
            }
        }

        public string OriginalFilePath
        {
            get
            {
                return Conversions.ToString(GetValue(OriginalFilePathProperty));
            }

            set
            {
                SetValue(OriginalFilePathProperty, value);
            }
        }

        public bool IsChecked
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsCheckedProperty));
            }

            set
            {
                SetValue(IsCheckedProperty, value);
            }
        }

        /// <summary>
        /// Used when no link type is known yet: RevitLinkType stays null and the file starts
        /// checked.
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
        /// Wraps the existing link type vss. IsChecked is not set here, so it keeps its registered
        /// default of false, unlike in the parameterless constructor.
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
