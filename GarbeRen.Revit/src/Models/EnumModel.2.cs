/*
 * Bindable pair of a display name and an integer value, held in WPF dependency properties.
 */
using Microsoft.VisualBasic.CompilerServices;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class EnumModel : DependencyObject
    {
        public static readonly DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(EnumModel));
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register("Value", typeof(int), typeof(EnumModel));

        public string Name
        {
            get
            {
                return Conversions.ToString(GetValue(NameProperty));
            }
            set
            {
                SetValue(NameProperty, value);
            }
        }

        public int Value
        {
            get
            {
                return Conversions.ToInteger(GetValue(ValueProperty));
            }
            set
            {
                SetValue(ValueProperty, value);
            }
        }

        /// <summary>
        /// Starts with an empty name and a zero value rather than null, so bound text shows blank.
        /// </summary>
        public EnumModel()
        {
            Name = "";
            Value = 0;
        }

        /// <summary>
        /// Stores the arguments as given. Nothing checks that the name matches the value, so a
        /// caller can pair any label with any integer.
        /// </summary>
        public EnumModel(string _name, int _value)
        {
            Name = _name;
            Value = _value;
        }
    }
}
