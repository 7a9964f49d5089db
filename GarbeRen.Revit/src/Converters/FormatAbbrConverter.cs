/*
 * Holds small one-way WPF converters for labels, opacity, enabling and visibility. Two wrap the
 * string form of a non-empty value in parentheses, and two map a boolean to an opacity string.
 * Four compare a count with zero or one to give an enabled flag or a Visibility. Values are
 * compared as plain objects through the Visual Basic runtime's late-bound operators, and every
 * ConvertBack returns null, so these bindings only flow from source to target.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Converters;
	public class FormatAbbrConverter:IValueConverter 
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Conversions.ToString turns the boxed value into text by Visual Basic rules; for
            // example "mm" becomes " (mm)", while a null or empty result gives an empty string
            // with no parentheses.
            string strValue = Conversions.ToString(value);
            if (!string.IsNullOrEmpty(strValue))
                return " (" + strValue + ")";
            else
                return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
			return null;
        }
    }
	
  public class FormatRuleConverter : IValueConverter
	{
	    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
	    {
			// Same pattern as FormatAbbrConverter with a "Rule: " prefix; for example "A" becomes
			// " (Rule: A)".
			string strValue = Conversions.ToString(value);
		    if (!string.IsNullOrEmpty(strValue))
			    return " (Rule: " + strValue + ")";
		    else
			    return "";
		}
		
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return null;
		}
	}
  public class TrueToGhostConverter : IValueConverter
	{
	    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
	    {
	        // The last argument false selects binary rather than text string comparison. A value
	        // equal to true gives the opacity string ".4", and anything else gives "1".
	        if (Operators.ConditionalCompareObjectEqual(value, true, false))
            {
				return ".4";
            }
            else
            {
                return "1";
            }
		}
		
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return null;
		}
	}
	
  public class FalseToGhostConverter : IValueConverter
	{
	    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
	    {
	        // Mirror of TrueToGhostConverter: a value equal to false gives ".4", and anything else
	        // gives "1".
	        if (Operators.ConditionalCompareObjectEqual(value, false, false))
            {
				return ".4";
            }
            else
            {
                return "1";
            }
		}
		
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return null;
		}
	}
	
    public class CountToEnableConverter : IValueConverter
	{
	    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
	    {
	        // Only a count strictly above zero enables; for example 3 gives true, while 0 or a
	        // negative count gives false.
	        if (Operators.ConditionalCompareObjectGreater(value, 0, false))
            {
				return true;
            }
            else
            {
                return false;
            }
		}
		
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return null;
		}
	}
	
     public class CountToDisableConverter : IValueConverter
	{
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
			 // Inverse of CountToEnableConverter: 0 gives true (enabled) and 2 gives false.
			 if (Operators.ConditionalCompareObjectGreater(value,0, false))
            {
				return false;
            }
            else
            {
                return true;
            }
		}
		
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return null;
		}
	}
	
	
      public class CountToShowConverter : IValueConverter
	{
	    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
	    {
	        // Collapsed removes the element from layout entirely, so an empty count leaves no gap.
	        if (Operators.ConditionalCompareObjectGreater(value, 0, false))
            {
				return Visibility.Visible;
            }
            else
            {
                return Visibility.Collapsed;
            }
		}
		
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return null;
		}
	}
	
	   public class MoreThanOneToHideConverter : IValueConverter
	{
	    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
	    {
	        // The threshold here is one, not zero: a count of 1 stays Visible, while 2 gives
	        // Hidden, which still reserves the element's space in layout.
	        if (Operators.ConditionalCompareObjectGreater(value, 1, false))
            {
				return Visibility.Hidden;
            }
            else
            {
                return Visibility.Visible;
            }
		}
		
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return null;
		}
	}
