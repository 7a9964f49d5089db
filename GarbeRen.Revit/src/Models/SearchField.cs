/*
 * Pairs an internal field name with the label shown for it. Both are stored as dependency
 * properties so a search UI can bind to them.
 */
using Microsoft.VisualBasic.CompilerServices;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class SearchField : DependencyObject
    {
        public static DependencyProperty FieldNameProperty = DependencyProperty.Register("FieldName", typeof(string), typeof(SearchField));
        public string FieldName
        {
            get => Conversions.ToString(GetValue(FieldNameProperty));
            set => SetValue(FieldNameProperty, value);
        }
        public static DependencyProperty DisplayNameProperty = DependencyProperty.Register("DisplayName", typeof(string), typeof(SearchField));
        public string DisplayName
        {
            get => Conversions.ToString(GetValue(DisplayNameProperty));
            set => SetValue(DisplayNameProperty, value);
        }

        /// <summary>
        /// Both values are stored exactly as passed. No name or label is checked, trimmed or
        /// defaulted.
        /// </summary>
        public SearchField(string _FieldName, string _DisplayName)
        {
            FieldName = _FieldName;
            DisplayName = _DisplayName;
        }
    }


}
