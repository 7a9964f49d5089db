/*
 * Holds the settings of one dimension line as WPF dependency properties so they can be bound in
 * the UI: the Revit element id of the dimension line, the id of its offset line, whether it is a
 * spline, and which side counts as exterior. Each getter reads the registered value and converts
 * it. The bool and enum getters go through Visual Basic conversions, so an unset value comes back
 * as false or as the enum member with value zero.
 */
using System.Windows;
using System.Windows.Markup;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
    public class IntAutoDimLine : DependencyObject
    {
        public static DependencyProperty DimensionLineIdProperty = DependencyProperty.Register("DimensionLineId", typeof(ElementId), typeof(IntAutoDimLine));

        public static DependencyProperty IsSplineProperty = DependencyProperty.Register("IsSpline", typeof(bool), typeof(IntAutoDimLine));

        public static DependencyProperty OffsetLineIdProperty = DependencyProperty.Register("OffsetLineId", typeof(ElementId), typeof(IntAutoDimLine));

        public static DependencyProperty ExteriorOrientationProperty =
            DependencyProperty.Register("ExteriorOrientation", typeof(Orientation), typeof(IntAutoDimLine));

        public ElementId DimensionLineId
        {
            get
            {
                return (ElementId)GetValue(DimensionLineIdProperty);
            }

            set
            {
                SetValue(DimensionLineIdProperty, value);
            }
        }

        public bool IsSpline
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsSplineProperty));
            }

            set
            {
                SetValue(IsSplineProperty, value);
            }
        }

        public ElementId OffsetLineId
        {
            get
            {
                return (ElementId)(GetValue(OffsetLineIdProperty));
            }

            set
            {
                SetValue(OffsetLineIdProperty, value);
            }
        }

        public Orientation ExteriorOrientation
        {
            get
            {
                // The stored value is boxed as the enum. It is turned into its integer and cast
                // back, which yields the same member.
                return (Orientation)Conversions.ToInteger(GetValue(ExteriorOrientationProperty));
            }

            set
            {
                SetValue(ExteriorOrientationProperty, value);
            }
        }
    }
}
