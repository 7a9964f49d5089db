/*
 * Wraps a Revit dimension in a WPF dependency object so its data can be bound in the user
 * interface. The constructor stores the dimension and its orientation, lets AutoDimTools nudge it,
 * then takes one of two paths. A multi-segment dimension gets one DimensionSegmentModel per
 * segment, each given this model as its parent. A single-value dimension instead has its text
 * extents measured, and the text width and height are read along the dimension's direction.
 */
using System.Collections.ObjectModel;
using System.Windows;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
	public class DimensionModel : DependencyObject
	{
		/// <summary>
		/// These are registered without metadata, so unset values read as null, zero or false.
		/// </summary>
		public static DependencyProperty DimensionProperty = DependencyProperty.Register("Dimension", typeof(Dimension), typeof(DimensionModel));
		public static DependencyProperty DimensionSegmentsProperty = DependencyProperty.Register("DimensionSegments", typeof(ObservableCollection<DimensionSegmentModel>), typeof(DimensionModel));
		public static DependencyProperty TextExtentsProperty = DependencyProperty.Register("TextExtents", typeof(BoundingBoxXYZ), typeof(DimensionModel));
		public static DependencyProperty TextWidthProperty = DependencyProperty.Register("TextWidth", typeof(double), typeof(DimensionModel));
		public static DependencyProperty TextHeightProperty = DependencyProperty.Register("TextHeight", typeof(double), typeof(DimensionModel));
		public static DependencyProperty IsHorizontalProperty = DependencyProperty.Register("IsHorizontal", typeof(bool), typeof(DimensionModel));

		public Dimension Dimension
		{
			get
			{
				return (Dimension)GetValue(DimensionProperty);
			}
			set
			{
				SetValue(DimensionProperty, value);
			}
		}
		public ObservableCollection<DimensionSegmentModel> DimensionSegments
		{
			get
			{
				return (ObservableCollection<DimensionSegmentModel>)GetValue(DimensionSegmentsProperty);
			}
			set
			{
				SetValue(DimensionSegmentsProperty, value);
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
		public bool IsHorizontal
		{
			get
			{
				return Conversions.ToBoolean(GetValue(IsHorizontalProperty));
			}
			set
			{
				SetValue(IsHorizontalProperty, value);
			}
		}


		// Constructor
		public DimensionModel(Document doc, ViewPlan v, Dimension d, bool _IsHorizontal)
		{
			Dimension = d;
			// The collection has to exist before the segment loop below adds to it.
			DimensionSegments = new ObservableCollection<DimensionSegmentModel>();
			// This is set before the text branch, which reads IsHorizontal back through the
			// property.
			IsHorizontal = _IsHorizontal;

			// Nudge dimension if needed
			AutoDimTools.NudgeDimensionIfNeeded(doc, d, _IsHorizontal);


			// Determine segment or dimension type
			if (d.Segments.Size > 0)
			{
				foreach (DimensionSegment item in d.Segments)
					DimensionSegments.Add(new DimensionSegmentModel(doc, v, this, item));
			}
			else
			{
				// This runs only when there are no segments. For a segmented dimension,
				// TextExtents stays null and TextWidth and TextHeight stay zero.
				TextExtents = AutoDimTools.GetTextExtents(doc, v, d.DimensionType, d.ValueString, IsHorizontal, d.TextPosition);

				if (IsHorizontal == true)
				{
					TextWidth = TextExtents.Max.X - TextExtents.Min.X;
					TextHeight = TextExtents.Max.Y - TextExtents.Min.Y;
				}
				else
				{
					// For a vertical dimension the axes swap, so width is measured along Y. For
					// example, extents of 0 to 0.5 in X and 0 to 2 in Y give a width of 2 and a
					// height of 0.5.
					TextWidth = TextExtents.Max.Y - TextExtents.Min.Y;
					TextHeight = TextExtents.Max.X - TextExtents.Min.X;
				}
			}
		}
	}
}
