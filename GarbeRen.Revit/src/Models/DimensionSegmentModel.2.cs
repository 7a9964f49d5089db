/*
 * Wraps one segment of a Revit dimension together with its parent dimension model, exposing both
 * as WPF dependency properties so they can be bound. The constructor asks AutoDimTools for the
 * bounding box of the segment's text, using the dimension's type, the segment's value string, the
 * dimension's orientation and the text position. It turns that box into a width and height
 * measured against the dimension's direction. GetMinBetweenDims then turns the width into a
 * minimum spacing. IsRelocated and IsHidden are flags that this class's own code leaves at their
 * default false.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class DimensionSegmentModel : DependencyObject
    {
        public static readonly DependencyProperty DimensionModelProperty = DependencyProperty.Register("DimensionModel", typeof(DimensionModel), typeof(DimensionSegmentModel));
        public static readonly DependencyProperty DimensionSegmentProperty = DependencyProperty.Register("DimensionSegment", typeof(DimensionSegment), typeof(DimensionSegmentModel));
        public static readonly DependencyProperty TextExtentsProperty = DependencyProperty.Register("TextExtents", typeof(BoundingBoxXYZ), typeof(DimensionSegmentModel));
        public static readonly DependencyProperty TextWidthProperty = DependencyProperty.Register("TextWidth", typeof(double), typeof(DimensionSegmentModel));
        public static readonly DependencyProperty TextHeightProperty = DependencyProperty.Register("TextHeight", typeof(double), typeof(DimensionSegmentModel));
        public static readonly DependencyProperty IsRelocatedProperty = DependencyProperty.Register("IsRelocated", typeof(bool), typeof(DimensionSegmentModel));
        public static readonly DependencyProperty IsHiddenProperty = DependencyProperty.Register("IsHidden", typeof(bool), typeof(DimensionSegmentModel));

        public DimensionModel DimensionModel
        {
            get
            {
                return (DimensionModel)GetValue(DimensionModelProperty);
            }
            set
            {
                SetValue(DimensionModelProperty, value);
            }
        }

        public DimensionSegment DimensionSegment
        {
            get
            {
                return (DimensionSegment)GetValue(DimensionSegmentProperty);
            }
            set
            {
                SetValue(DimensionSegmentProperty, value);
            }
        }

        public BoundingBoxXYZ TextExtents
        {
            get
            {
                return (BoundingBoxXYZ)GetValue(TextExtentsProperty);
            }
            set
            {
                SetValue(TextExtentsProperty, value);
            }
        }

        public double TextWidth
        {
            get
            {
                return Conversions.ToDouble(GetValue(TextWidthProperty));
            }
            set
            {
                SetValue(TextWidthProperty, value);
            }
        }

        public double TextHeight
        {
            get
            {
                return Conversions.ToDouble(GetValue(TextHeightProperty));
            }
            set
            {
                SetValue(TextHeightProperty, value);
            }
        }

        public bool IsRelocated
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsRelocatedProperty));
            }
            set
            {
                SetValue(IsRelocatedProperty, value);
            }
        }

        public bool IsHidden
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsHiddenProperty));
            }
            set
            {
                SetValue(IsHiddenProperty, value);
            }
        }

        /// <summary>
        /// Minimum gap needed beside this segment: the text width, plus a quarter of it as margin,
        /// plus half a tick. For TextWidth 2.0 and tickSize 0.4 it returns 2.0 * 1.25 + 0.2 = 2.7,
        /// in the same units as the text extents.
        /// </summary>
        public double GetMinBetweenDims(double tickSize)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DimensionSegmentModel", nameof(GetMinBetweenDims)));
            return this.TextWidth * 1.25 + tickSize / 2.0;
        }

        public DimensionSegmentModel(Autodesk.Revit.DB.Document doc, ViewPlan v, DimensionModel dm, DimensionSegment ds)
        {
            // dm, dm.Dimension and ds are all dereferenced in the extents call below, so none of
            // them may be null, and that call must return a box for the width and height steps to
            // work.
            this.DimensionModel = dm;
            this.DimensionSegment = ds;
            this.TextExtents = AutoDimTools.GetTextExtents(doc, v, dm.Dimension.DimensionType, ds.ValueString, dm.IsHorizontal, ds.TextPosition);
            // Width is always the span along the dimension's direction and height the span across
            // it. With extents from (0,0) to (3,1), a horizontal dimension gives width 3 and
            // height 1, and any other dimension gives width 1 and height 3.
            if (dm.IsHorizontal)
            {
                this.TextWidth = this.TextExtents.Max.X - this.TextExtents.Min.X;
                this.TextHeight = this.TextExtents.Max.Y - this.TextExtents.Min.Y;
            }
            else
            {
                this.TextWidth = this.TextExtents.Max.Y - this.TextExtents.Min.Y;
                this.TextHeight = this.TextExtents.Max.X - this.TextExtents.Min.X;
            }
        }
    }
}
