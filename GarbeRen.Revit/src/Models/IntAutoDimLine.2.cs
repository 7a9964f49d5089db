/*
 * Holds two Revit element ids, a spline flag and an orientation as WPF dependency properties, so
 * the values can take part in data binding; the class has no behaviour of its own, and callers set
 * each property after construction.
 */
using Autodesk.Revit.DB;
using System;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class IntAutoDimLine : DependencyObject
    {
        public static DependencyProperty DimensionLineIdProperty = DependencyProperty.Register("DimensionLineId", typeof(ElementId), typeof(IntAutoDimLine));

        public ElementId DimensionLineId
        {
            get { return (ElementId)GetValue(DimensionLineIdProperty); }
            set { SetValue(DimensionLineIdProperty, value); }
        }

        public static DependencyProperty IsSplineProperty = DependencyProperty.Register("IsSpline", typeof(bool), typeof(IntAutoDimLine));

        public Boolean IsSpline
        {
            get { return (Boolean)GetValue(IsSplineProperty); }
            set { SetValue(IsSplineProperty, value); }
        }

        public static DependencyProperty OffsetLineIdProperty = DependencyProperty.Register("OffsetLineId", typeof(ElementId), typeof(IntAutoDimLine));

        public ElementId OffsetLineId
        {
            get { return (ElementId)GetValue(OffsetLineIdProperty); }
            set { SetValue(OffsetLineIdProperty, value); }
        }

        public static DependencyProperty ExteriorOrientationProperty = DependencyProperty.Register("ExteriorOrientation", typeof(Orientation), typeof(IntAutoDimLine));

        public Orientation ExteriorOrientation
        {
            get { return (Orientation)GetValue(ExteriorOrientationProperty); }
            set { SetValue(ExteriorOrientationProperty, value); }
        }

        /// <summary>
        /// Assigns nothing, and the registrations give no default metadata. Until a caller sets
        /// them, both ids read null, IsSpline reads false and ExteriorOrientation holds its enum
        /// zero value.
        /// </summary>
        public IntAutoDimLine()
        {

        }

        
    }
}
