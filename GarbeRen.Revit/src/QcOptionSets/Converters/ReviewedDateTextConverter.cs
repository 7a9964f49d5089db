/*
 * Part of a WPF value converter over the shared QC models, with a ConvertBack that returns null.
 */
using GarbeRen.Common.Models;
using System;
using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.QcOptionSets.Converters;

public partial class ReviewedDateTextConverter : IValueConverter
{
    public ReviewedDateTextConverter()
    {
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
        return null;
    }
}
