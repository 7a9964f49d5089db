using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;
using GarbeRen.Common.Models;
using Color = System.Windows.Media.Color;

namespace GarbeRen.Revit.QcOptionSets.Converters
{
    /// <summary>
    /// Maps a <see cref="QcReviewStatus"/> to a left-stripe
    /// <see cref="SolidColorBrush"/>:
    ///
    ///   NeedsReview      → #c47f00 (amber)
    ///   Verified         → #1a7a3a (green)
    ///   RecheckRequired  → #991b1b (red)
    /// </summary>
    public class QcStatusToBrushConverter : IValueConverter
    {
        private static readonly SolidColorBrush NeedsReviewBrush  = MakeBrush("#c47f00"); // amber
        private static readonly SolidColorBrush VerifiedBrush     = MakeBrush("#1a7a3a"); // green
        private static readonly SolidColorBrush RecheckRequiredBrush = MakeBrush("#991b1b"); // red

        /// <summary>Converts a QC review status to its matching stripe colour.</summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Anything that is not a status, including null, gets a transparent stripe, so no
            // colour is drawn.
            if (!(value is QcReviewStatus status))
                return Brushes.Transparent;

            switch (status)
            {
                case QcReviewStatus.Verified:         return VerifiedBrush;
                case QcReviewStatus.RecheckRequired:  return RecheckRequiredBrush;
                // NeedsReview and any status value not listed above share the amber brush.
                default:                              return NeedsReviewBrush;   // + any unknown value
            }
        }

        private static SolidColorBrush MakeBrush(string hex)
        {
            // A string that fails to parse falls back to the default Color, which has zero alpha
            // and draws nothing.
            var brush = new SolidColorBrush((Color?)ColorConverter.ConvertFromString(hex) ?? default(Color));
            // Frozen brushes can be shared across threads and across every row that binds this
            // converter.
            brush.Freeze(); // make it render-thread safe
            return brush;
        }

        /// <summary>Two-way binding is not supported.</summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
            => null;
    }
}
