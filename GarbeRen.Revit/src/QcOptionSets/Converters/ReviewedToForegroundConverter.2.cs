/*
 * WPF value converter that picks a text brush from a QcReviewStatus and falls back to black for
 * anything else. Its two colour brushes are built once and frozen, so every binding shares the
 * same objects.
 */
using GarbeRen.Common.Models;
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;
using Brushes = System.Windows.Media.Brushes;
using SolidColorBrush = System.Windows.Media.SolidColorBrush;

namespace GarbeRen.Revit.QcOptionSets.Converters
{
    /// <summary>
    /// Maps QC review status to a foreground brush:
    ///   NeedsReview or RecheckRequired → dark blue
    ///   Verified                       → dark green
    ///   anything else                  → black
    /// </summary>
    public class ReviewedToForegroundConverter : IValueConverter
    {
        /// <summary>
        /// Navy is RGB 0,0,128; both brushes are static, so all converter instances return the very
        /// same brush objects.
        /// </summary>
        private static readonly SolidColorBrush NavyBrush  = CreateFrozen(Color.FromRgb(0, 0, 128));
        private static readonly SolidColorBrush GreenBrush = CreateFrozen(Color.FromRgb(0x16, 0x65, 0x34));

        /// <summary>
        /// Freezing makes the brush immutable, which lets WPF share it across elements and threads.
        /// </summary>
        private static SolidColorBrush CreateFrozen(Color color)
        {
            var brush = new SolidColorBrush(color);
            brush.Freeze();
            return brush;
        }

        /// <summary>
        /// A null, a value that is not a status, or an enum value with no case here falls through
        /// the switch to the black brush.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is QcReviewStatus status)
            {
                switch (status)
                {
                    case QcReviewStatus.NeedsReview:
                    case QcReviewStatus.RecheckRequired:
                        return NavyBrush;

                    case QcReviewStatus.Verified:
                        return GreenBrush;
                }
            }

            return Brushes.Black;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
            => null;
    }
}
