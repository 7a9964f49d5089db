/*
 * Computes two minimum spacings for automatic dimensioning from a dimension type and returns them
 * as "Min FR = a, Min BL = b". Text height is measured inside a transaction that is then rolled
 * back, so the model is left unchanged. The other inputs are read from the type's parameters and
 * from its arrowhead type.
 */
using Microsoft.VisualBasic;
using System;
using System.Globalization;
using System.Windows.Data;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Converters
{
    public class DimensionTypeToMinAutoDimSpacingConverter : IValueConverter
    {
        public DimensionTypeToMinAutoDimSpacingConverter()
        {
        }

        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var dimType = (DimensionType)value;

            int DECIMAL_PLACES = 48;

            double textWidth = 0d;
            double textHeight = 0d;

            // Measuring text needs an open transaction, and rolling it back discards whatever the
            // measurement created. The document's active view must be a ViewPlan, or the cast
            // throws.
            using (Transaction transaction = new Transaction(dimType.Document, "Get Text Dimensions"))
            {
                transaction.Start();
                AutoDimTools.GetTextWidthHeight(dimType.Document, (ViewPlan)dimType.Document.ActiveView, dimType, "1234567890", ref textWidth, ref textHeight);
                transaction.RollBack();
            }

            // Revit lengths are stored in feet, so multiplying by 12 gives inches before the
            // further DECIMAL_PLACES scaling.
            double dimTextSize = dimType.get_Parameter(BuiltInParameter.TEXT_SIZE).AsDouble() * 12d * DECIMAL_PLACES;
            double dimLineExt = dimType.get_Parameter(BuiltInParameter.DIM_LINE_EXTENSION).AsDouble() * 12d * DECIMAL_PLACES;
            double dimWidthSpacing = dimType.get_Parameter(BuiltInParameter.DIM_STYLE_DIM_LINE_SNAP_DIST).AsDouble() * 12d * DECIMAL_PLACES;
            double dimMinFont = 0d;
            try
            {
                // If the arrowhead type or its size can't be read, the warning is logged and
                // dimMinFont stays 0.
                var font = (ElementType)dimType.Document.GetElement(dimType.get_Parameter(BuiltInParameter.LEADER_ARROWHEAD).AsElementId());
                dimMinFont = font.get_Parameter(BuiltInParameter.ARROW_SIZE).AsDouble() * 12d * DECIMAL_PLACES;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            // Example: textHeight 0.5, extension 2 and snap distance 3 give FR = 0.5*2 + 2 + 3 =
            // 6. With an arrow size of 4, BL = 1 + 2 + 4/2 = 5.
            double dimFontReq = textHeight * 2d + dimLineExt + dimWidthSpacing;
            double dimZoneFontReq = textHeight * 2d + dimLineExt + dimMinFont / 2d;

            return "Min FR = " + dimFontReq.ToString() + ", Min BL = " + dimZoneFontReq.ToString();
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
