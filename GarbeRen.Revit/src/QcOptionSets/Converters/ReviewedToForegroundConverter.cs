/*
 * Maps a QcReviewStatus to a foreground brush. Verified gets the green brush, NeedsReview and
 * RecheckRequired share the navy brush, and anything else falls back to black. ConvertBack returns
 * null.
 */
using GarbeRen.Common.Models;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using Color = System.Windows.Media.Color;

namespace GarbeRen.Revit.QcOptionSets.Converters;

public class ReviewedToForegroundConverter : IValueConverter
{
    private static readonly SolidColorBrush NavyBrush = CreateFrozen(Color.FromRgb(0, 0, 128));
    private static readonly SolidColorBrush GreenBrush = CreateFrozen(Color.FromRgb(22, 101, 52));

    /// <summary>
    /// The brush is frozen so the static instance is read-only and can be handed out from every
    /// Convert call.
    /// </summary>
    private static SolidColorBrush CreateFrozen(Color color)
    {
        SolidColorBrush brush = new SolidColorBrush(color);
        brush.Freeze();
        return brush;
    }

    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        if (value is QcReviewStatus status)
        {
            switch (status)
            {
                case QcReviewStatus.NeedsReview:
                    return NavyBrush;
                case QcReviewStatus.Verified:
                    return GreenBrush;
                case QcReviewStatus.RecheckRequired:
                    return NavyBrush;
                default: break;
            }
        }
        // Reached for null input, a value that is not a QcReviewStatus, or a status outside the
        // three handled cases.
        return Brushes.Black;
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
        return null;
    }
}
