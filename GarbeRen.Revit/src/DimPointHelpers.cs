/*
 * Geometric tests for axis-aligned wall segments, using only their centerline ends and X/Y. One
 * test checks whether another wall on the same named side lies beyond a corner and overlaps it.
 * The other checks whether a point lies close to a horizontal or vertical segment.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;

namespace GarbeRen.Revit
{
	public class DimPointHelpers
	{
		public DimPointHelpers()
		{

		}

		/// <summary>
		/// Ignores the two walls that form the corner and any wall whose Side differs. The first
		/// blocking wall found returns true.
		/// </summary>
		public static bool IsOrientationBlocked(
			XYZ cornerPt, 
			string orientation, 
			List<ExtWallSeg> walls,
			    ExtWallSeg horzWall, 
			    ExtWallSeg vertWall)
		{
			Logger.LogDebug($"{nameof(DimPointHelpers)}.{nameof(IsOrientationBlocked)}");
			foreach (var w in walls)
			{
				if (w == horzWall || w == vertWall) continue;
				if (w.Side != orientation) continue;
				if (BlocksCorner(w, orientation, cornerPt)) return true;
			}
			return false;
		}

		/// <summary>
		/// For Front, the wall's mid Y must be more than 0.5 below the corner; for Back, more than
		/// 0.5 above it. The corner X must also fall within the wall's X span plus 0.5. Left and
		/// Right apply the same tests on X. For example, corner (10,20) and a Front wall from
		/// (5,12) to (15,12) give 12 &lt; 19.5 and 10 within 4.5..15.5, so the corner is blocked.
		/// Any other side string never blocks.
		/// </summary>
		private static bool BlocksCorner(ExtWallSeg w, string orientation, XYZ cornerPt)
		{
			Logger.LogDebug($"{nameof(DimPointHelpers)}.{nameof(BlocksCorner)}");
			switch (orientation)
			{
				case "Front":
				case "Back":
					{
						double wallY = (w.CenterP1.Y + w.CenterP2.Y) / 2.0;
						bool correctSide = orientation == "Front"
							? wallY < cornerPt.Y - 0.5
							: wallY > cornerPt.Y + 0.5;
						if (!correctSide) return false;
						double xMin = Math.Min(w.CenterP1.X, w.CenterP2.X);
						double xMax = Math.Max(w.CenterP1.X, w.CenterP2.X);
						return cornerPt.X >= xMin - 0.5 && cornerPt.X <= xMax + 0.5;
					}
				case "Left":
				case "Right":
					{
						double wallX = (w.CenterP1.X + w.CenterP2.X) / 2.0;
						bool correctSide = orientation == "Left"
							? wallX < cornerPt.X - 0.5
							: wallX > cornerPt.X + 0.5;
						if (!correctSide) return false;
						double yMin = Math.Min(w.CenterP1.Y, w.CenterP2.Y);
						double yMax = Math.Max(w.CenterP1.Y, w.CenterP2.Y);
						return cornerPt.Y >= yMin - 0.5 && cornerPt.Y <= yMax + 0.5;
					}
				default:
					return false;
			}
		}

		/// <summary>
		/// A cheap bounding-box test, widened by the tolerance, runs first. Then the distance to
		/// the line is checked only for segments that are horizontal or vertical within 0.01;
		/// diagonal segments return false. For example, segment (0,0)-(10,0) with tolerance 1
		/// accepts (10.5,0.8).
		/// </summary>
		public static bool IsPointNearSegment(XYZ pt, XYZ segP1, XYZ segP2, double tolerance)
		{
			Logger.LogDebug($"{nameof(DimPointHelpers)}.{nameof(IsPointNearSegment)}");
			double xMin = Math.Min(segP1.X, segP2.X) - tolerance;
			double xMax = Math.Max(segP1.X, segP2.X) + tolerance;
			double yMin = Math.Min(segP1.Y, segP2.Y) - tolerance;
			double yMax = Math.Max(segP1.Y, segP2.Y) + tolerance;

			if (pt.X < xMin || pt.X > xMax || pt.Y < yMin || pt.Y > yMax) return false;

			bool isHorz = Math.Abs(segP1.Y - segP2.Y) < 0.01;
			bool isVert = Math.Abs(segP1.X - segP2.X) < 0.01;

			if (isHorz) return Math.Abs(pt.Y - segP1.Y) < tolerance;
			if (isVert) return Math.Abs(pt.X - segP1.X) < tolerance;
			return false;
		}
	}
}
