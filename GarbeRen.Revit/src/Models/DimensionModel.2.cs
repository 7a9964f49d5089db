/*
 * Wraps a Revit dimension for WPF binding and records the text sizes the layout logic needs. The
 * constructor first lets AutoDimTools nudge the dimension. When the dimension has segments, it
 * builds one DimensionSegmentModel for each segment; otherwise it measures the dimension's own
 * text and stores width and height along and across the dimension. All values are dependency
 * properties, so bindings see changes to them.
 */
using Autodesk.Revit.DB;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Derives from DependencyObject, so each instance belongs to the thread that created it.
    /// </summary>
    public class DimensionModel : DependencyObject
    {
        /// <summary>
        /// Registered without metadata, so the default is null.
        /// </summary>
        public static DependencyProperty DimensionProperty = DependencyProperty.Register("Dimension",
                                                                                         typeof(Dimension),
                                                                                         typeof(DimensionModel));

        public Dimension Dimension
        {
            get { return (Dimension)GetValue(DimensionProperty); }
            set { SetValue(DimensionProperty, value); }
        }

        public static DependencyProperty DimensionSegmentsProperty = DependencyProperty.Register("DimensionSegments",
                                                                                                 typeof(ObservableCollection<DimensionSegmentModel>),
                                                                                                 typeof(DimensionModel));

        public ObservableCollection<DimensionSegmentModel> DimensionSegments
        {
            get { return (ObservableCollection<DimensionSegmentModel>)GetValue(DimensionSegmentsProperty); }
            set { SetValue(DimensionSegmentsProperty, value); }
        }

        /// <summary>
        /// Set only for dimensions without segments; stays null for segmented ones.
        /// </summary>
        public static DependencyProperty TextExtentsProperty = DependencyProperty.Register("TextExtents",
                                                                                           typeof(BoundingBoxXYZ),
                                                                                           typeof(DimensionModel));

        public BoundingBoxXYZ TextExtents
        {
            get { return (BoundingBoxXYZ)GetValue(TextExtentsProperty); }
            set { SetValue(TextExtentsProperty, value); }
        }

        //Use to evaluate settings on the Dynamo part. As viewModel cannot be evaluated correctly.

        public static DependencyProperty TextWidthProperty = DependencyProperty.Register("TextWidth",
                                                                                         typeof(double),
                                                                                         typeof(DimensionModel));
        /// <summary>
        /// Text size along the dimension line; stays 0 for segmented dimensions, since only the
        /// unsegmented path sets it.
        /// </summary>
        public double TextWidth
        {
            get { return (double)GetValue(TextWidthProperty); }
            set { SetValue(TextWidthProperty, value); }
        }

        public static DependencyProperty TextHeightProperty = DependencyProperty.Register("TextHeight",
                                                                                         typeof(double),
                                                                                         typeof(DimensionModel));

        public double TextHeight
        {
            get { return (double)GetValue(TextHeightProperty); }
            set { SetValue(TextHeightProperty, value); }
        }

        public static DependencyProperty IsHorizontalProperty = DependencyProperty.Register("IsHorizontal",
                                                                                           typeof(bool),
                                                                                           typeof(DimensionModel));
        /// <summary>
        /// Decides which axis of the text extents counts as width.
        /// </summary>
        public bool IsHorizontal
        {
            get { return (bool)GetValue(IsHorizontalProperty); }
            set { SetValue(IsHorizontalProperty, value); }
        }

        public DimensionModel(Document doc, ViewPlan v, Dimension d, bool _IsHorizontal)
        {
            Dimension = d;
            // Created before the loop so that segments can be added; for unsegmented dimensions it
            // stays empty.
            DimensionSegments = [];
            IsHorizontal = _IsHorizontal;

            // Nudged before measuring, so the text position read below reflects the final
            // placement.
            AutoDimTools.NudgeDimensionIfNeeded(doc, d, _IsHorizontal);
            //At this point the dim has already been created and inserted into the doc and view.
            //There are a bunch of properties we need to know that Revit doesn't provide, like
            //TextWidth, TextHeight, and text insertion point. We need these properties as early
            //as possible because they are fundamental in the collision avoidance algorithm.

            if (d.Segments.Size > 0)
            {
                // Each segment model receives this object as its owner; TextExtents and the two
                // sizes stay unset on this path.
                foreach(DimensionSegment segment in d.Segments)
                {
                    DimensionSegments.Add(new DimensionSegmentModel(doc, v, this, segment));
                }
            }
            else
            {
                // Extents of the value text, from the dimension type, value string, orientation
                // and current text position.
                TextExtents = AutoDimTools.GetTextExtents(doc, 
                                                          v, 
                                                          d.DimensionType, 
                                                          d.ValueString, 
                                                          IsHorizontal, 
                                                          d.TextPosition);

                if (IsHorizontal)
                {
                    TextWidth = TextExtents.Max.X - TextExtents.Min.X;
                    TextHeight = TextExtents.Max.Y - TextExtents.Min.Y;
                }
                else
                {
                    // For a vertical dimension the axes swap: extents 0.01 wide in X and 0.05 in Y
                    // give a TextWidth of 0.05 and a TextHeight of 0.01.
                    TextWidth = TextExtents.Max.Y - TextExtents.Min.Y;
                    TextHeight = TextExtents.Max.X - TextExtents.Min.X;
                }
            }
        }
    }
}
