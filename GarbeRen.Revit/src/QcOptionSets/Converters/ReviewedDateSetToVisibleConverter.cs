/*
 * Part of a WPF value converter whose ConvertBack returns null; the ModelQcOptSet alias names the
 * shared QC option set item model.
 */
using ModelQcOptSet = GarbeRen.Common.Models.QcOptionSetItem;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.QcOptionSets.Converters;

public partial class ReviewedDateSetToVisibleConverter : IValueConverter
{
    public ReviewedDateSetToVisibleConverter()
    {
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
        return null;
    }
}
