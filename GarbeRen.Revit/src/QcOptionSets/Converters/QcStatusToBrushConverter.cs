/*
 * Holds three brushes, built once from hex colour strings and named after review states, for a WPF
 * value converter whose back-conversion returns null.
 */
using GarbeRen.Common.Models;
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace GarbeRen.Revit.QcOptionSets.Converters;

public partial class QcStatusToBrushConverter : IValueConverter
{
    private static readonly SolidColorBrush NeedsReviewBrush = MakeBrush("#c47f00");
    private static readonly SolidColorBrush VerifiedBrush = MakeBrush("#1a7a3a");
    private static readonly SolidColorBrush RecheckRequiredBrush = MakeBrush("#991b1b");

    public QcStatusToBrushConverter()
    {
    }

    /// <summary>
    /// ColorConverter parses the hex text. A null result falls back to default(Color), which is
    /// transparent black with every channel zero. Freezing makes the brush read-only, so the one
    /// static instance can be shared by every binding and thread.
    /// </summary>
    private static SolidColorBrush MakeBrush(string hex)
    {
        object converted = ColorConverter.ConvertFromString(hex);
        SolidColorBrush brush = new SolidColorBrush(converted == null ? default(Color) : (Color)converted);
        brush.Freeze();
        return brush;
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
        return null;
    }
}
