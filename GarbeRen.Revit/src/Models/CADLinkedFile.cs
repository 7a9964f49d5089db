/*
 * Each value of a linked CAD file entry lives in a registered dependency property. A plain
 * property reads and writes it through GetValue and SetValue, so WPF bindings and code share one
 * store. Both constructors give the entry its own new CADLinkTypeModel and empty text fields. They
 * differ only in CADLinkType and the check state.
 */
using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Bindable model for one linked CAD file, pairing its link type with the rule and the original
    /// and new paths of one linked-file option condition (the CAD twin of LinkedFile).
    /// </summary>
    public class CADLinkedFile : DependencyObject
    {
        public static DependencyProperty CADLinkTypeProperty = DependencyProperty.Register("CADLinkType", typeof(CADLinkType), typeof(CADLinkedFile));

        public CADLinkType CADLinkType
        {
            get { return (CADLinkType)GetValue(CADLinkTypeProperty); }
            set { SetValue(CADLinkTypeProperty, value); }
        }

        /// <summary>
        /// CADLinkModel2 is set apart from CADLinkType, and neither setter updates the other. Each
        /// constructor creates a new CADLinkTypeModel, so entries built here start with separate
        /// models.
        /// </summary>
        public static DependencyProperty CADLinkModel2Property = DependencyProperty.Register("CADLinkModel2", typeof(CADLinkTypeModel), typeof(CADLinkedFile));

        public CADLinkTypeModel CADLinkModel2
        {
            get { return (CADLinkTypeModel)GetValue(CADLinkModel2Property); }
            set { SetValue(CADLinkModel2Property, value); }
        }

        public static DependencyProperty RulesProperty = DependencyProperty.Register("Rules", typeof(string), typeof(CADLinkedFile));

        public string Rules
        {
            get { return (string)GetValue(RulesProperty); }
            set { SetValue(RulesProperty, value); }
        }

        public static DependencyProperty NewFilePathProperty = DependencyProperty.Register("NewFilePath", typeof(string), typeof(CADLinkedFile));

        public string NewFilePath
        {
            get { return (string)GetValue(NewFilePathProperty); }
            set { SetValue(NewFilePathProperty, value); }
        }

        public static DependencyProperty OriginalFilePathProperty = DependencyProperty.Register("OriginalFilePath", typeof(string), typeof(CADLinkedFile));

        public string OriginalFilePath
        {
            get { return (string)GetValue(OriginalFilePathProperty); }
            set { SetValue(OriginalFilePathProperty, value); }
        }

        /// <summary>
        /// Registered without metadata, so the default is false until something sets it.
        /// </summary>
        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(CADLinkedFile));

        public bool IsChecked
        {
            get { return (bool)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }

        /// <summary>
        /// New entries start checked and with empty strings, as LinkedFile's do.
        /// </summary>
        public CADLinkedFile()
        {
            IsChecked = true;
            CADLinkModel2 = new CADLinkTypeModel();
            CADLinkType = null;
            Rules = "";
            OriginalFilePath = "";
            NewFilePath = "";
        }

        /// <summary>
        /// Unlike the parameterless constructor, this one never sets IsChecked. An entry built from
        /// a link type therefore starts unchecked.
        /// </summary>
        public CADLinkedFile(CADLinkType clt)
        {
            CADLinkModel2 = new CADLinkTypeModel();
            CADLinkType = clt;
            Rules = "";
            OriginalFilePath = "";
            NewFilePath = "";
        }
    }
}
