/*
 * Wraps one segment of a Revit dimension, together with its parent dimension model and the
 * measured size of the segment's value text, as WPF dependency properties. The constructor asks
 * AutoDimTools for the text's bounding box in the given plan view. It then turns that box into a
 * width along the dimension line and a height across it. GetMinBetweenDims turns that width into a
 * minimum spacing. IsRelocated and IsHidden are only stored here and start false.
 */
using Autodesk.Revit.DB;
using System;
using System.Windows;

namespace GarbeRen.Revit.Models;

public class DimensionSegmentModel : DependencyObject
{
    public static DependencyProperty DimensionModelProperty = DependencyProperty.Register(nameof(DimensionModel), typeof(DimensionModel), typeof(DimensionSegmentModel));
    public DimensionModel DimensionModel
    {
        get { return (DimensionModel)GetValue(DimensionModelProperty); }
        set { SetValue(DimensionModelProperty, value); }
    }
    public static DependencyProperty DimensionSegmentProperty = DependencyProperty.Register(nameof(DimensionSegment), typeof(DimensionSegment), typeof(DimensionSegmentModel));
    public DimensionSegment DimensionSegment
    {
        get { return (DimensionSegment)GetValue(DimensionSegmentProperty); }
        set { SetValue(DimensionSegmentProperty, value); }
    }
    public static DependencyProperty TextExtentsProperty = DependencyProperty.Register(nameof(TextExtents), typeof(BoundingBoxXYZ), typeof(DimensionSegmentModel));
    public BoundingBoxXYZ TextExtents
    {
        get { return (BoundingBoxXYZ)GetValue(TextExtentsProperty); }
        set { SetValue(TextExtentsProperty, value); }
    }
    public static DependencyProperty TextWidthProperty = DependencyProperty.Register(nameof(TextWidth), typeof(Double), typeof(DimensionSegmentModel));
    public Double TextWidth
    {
        get { return (Double)GetValue(TextWidthProperty); }
        set { SetValue(TextWidthProperty, value); }
    }
    public static DependencyProperty TextHeightProperty = DependencyProperty.Register(nameof(TextHeight), typeof(Double), typeof(DimensionSegmentModel));
    public Double TextHeight
    {
        get { return (Double)GetValue(TextHeightProperty); }
        set { SetValue(TextHeightProperty, value); }
    }
    public static DependencyProperty IsRelocatedProperty = DependencyProperty.Register(nameof(IsRelocated), typeof(Boolean), typeof(DimensionSegmentModel));
    public Boolean IsRelocated
    {
        get { return (Boolean)GetValue(IsRelocatedProperty); }
        set { SetValue(IsRelocatedProperty, value); }
    }
    public static DependencyProperty IsHiddenProperty = DependencyProperty.Register(nameof(IsHidden), typeof(Boolean), typeof(DimensionSegmentModel));
    public Boolean IsHidden
    {
        get { return (Boolean)GetValue(IsHiddenProperty); }
        set { SetValue(IsHiddenProperty, value); }
    }
    public double GetMinBetweenDims(double tickSize)
    {
        Logger.LogDebug($"{nameof(DimensionSegmentModel)}.{nameof(GetMinBetweenDims)}");
        // Example: text 0.8 wide with a tick size of 0.2 gives 0.8 × 1.25 + 0.1 = 1.1. The result
        // is in whatever units the caller uses for both TextWidth and tickSize.
        return this.TextWidth * 1.25 + tickSize / 2;
    }
    public DimensionSegmentModel(Document doc, ViewPlan v, DimensionModel dm, DimensionSegment ds)
    {
        this.DimensionModel = dm;
        this.DimensionSegment = ds;
        // The box depends on the dimension type, the segment's value string, its text position and
        // the dimension's direction, so dm.Dimension must already be set.
        this.TextExtents = AutoDimTools.GetTextExtents(doc, v, dm.Dimension.DimensionType, ds.ValueString, dm.IsHorizontal, ds.TextPosition);
        // For a horizontal dimension the text runs along X, so width is the X span; for a vertical
        // one the spans swap, which keeps TextWidth along the dimension line. Example: a box from
        // (0,0) to (0.3,1.2) on a vertical dimension gives a width of 1.2 and a height of 0.3.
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
