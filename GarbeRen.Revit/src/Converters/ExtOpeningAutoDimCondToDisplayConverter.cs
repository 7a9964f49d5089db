/*
 * Renders an exterior opening auto-dimension condition as a short label. The label lists which
 * dimension points are used (LEFT, RIGHT, CENTER), then " @", then which sides apply (FRONT, BACK,
 * LEFT, RIGHT). Parts within each group are joined with "/" in that fixed order. Null, other types
 * or an exception give an empty string.
 */
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using System;
using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class ExtOpeningAutoDimCondToDisplayConverter : IValueConverter
    {
        public ExtOpeningAutoDimCondToDisplayConverter()
        {
        }

        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (value is null)
                    return "";
                if (value is ExtOpeningAutoDimCond)
                {
                    var extOpgCond = (ExtOpeningAutoDimCond)value;

                    var s = "";
                    if (extOpgCond.DimLeft)
                        s += "LEFT";
                    if (extOpgCond.DimRight)
                    {
                        // A separator is added only when an earlier flag in the same group already
                        // wrote text, so no leading or doubled slash appears.
                        if (extOpgCond.DimLeft)
                            s += "/";
                        s += "RIGHT";
                    }
                    if (extOpgCond.DimCenter)
                    {
                        if (extOpgCond.DimLeft || extOpgCond.DimRight)
                            s += "/";
                        s += "CENTER";
                    }

                    // The marker is always added, so a condition with no flags set still shows "
                    // @".
                    s += " @";

                    if (extOpgCond.IsFront)
                        s += "FRONT";
                    if (extOpgCond.IsBack)
                    {
                        if (extOpgCond.IsFront)
                            s += "/";
                        s += "BACK";
                    }
                    if (extOpgCond.IsLeft)
                    {
                        if (extOpgCond.IsFront || extOpgCond.IsBack)
                            s += "/";
                        s += "LEFT";
                    }
                    if (extOpgCond.IsRight)
                    {
                        if (extOpgCond.IsFront || extOpgCond.IsBack || extOpgCond.IsLeft)
                            s += "/";
                        s += "RIGHT";
                    }
                    // Example: with DimLeft, DimCenter, IsBack and IsRight set, the label is
                    // "LEFT/CENTER @BACK/RIGHT".
                    return s;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
