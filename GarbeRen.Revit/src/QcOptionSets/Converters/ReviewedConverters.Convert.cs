using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.QcOptionSets.Converters;

// The display halves of the reviewed-date converters. A QC option set's ReviewedDate is
// DateTime.MinValue until it has been reviewed.

public partial class ReviewedDateTextConverter
{
    /// <summary>The review date in the culture's short date form, or "" before any review.</summary>
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        return value is DateTime date && date != DateTime.MinValue ? date.ToString("d", culture) : "";
    }
}

public partial class ReviewedTimeTextConverter
{
    /// <summary>The review time in the culture's short time form, or "" before any review.</summary>
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        return value is DateTime date && date != DateTime.MinValue ? date.ToString("t", culture) : "";
    }
}

public partial class ReviewedDateSetToVisibleConverter
{
    /// <summary>Visible once the set has a review date, collapsed before.</summary>
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        return value is DateTime date && date != DateTime.MinValue ? Visibility.Visible : Visibility.Collapsed;
    }
}
