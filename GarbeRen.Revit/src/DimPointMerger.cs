/*
 * Snaps points onto a wall's core line and greedily clusters DimPoints that lie within 0.5 of each
 * other on X and Y. Each cluster gathers its distinct orientations and combines coordinates when
 * Front/Back and Left/Right points meet. The result depends on input order, because each later
 * point is compared with the cluster's current, possibly moved, point.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
	public class DimPointMerger
	{
		public DimPointMerger()
		{

		}

		/// <summary>
		/// The IsHorz check comes first; only the coordinate across the wall is replaced by CoreP1,
		/// and Z is kept.
		/// </summary>
		public static XYZ ProjectPointToCoreFace(XYZ pt, ExtWallSeg ws)
		{
			Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(ProjectPointToCoreFace)}");
			if (ws.IsHorz) return new XYZ(pt.X, ws.CoreP1.Y, pt.Z);
			if (ws.IsVert) return new XYZ(ws.CoreP1.X, pt.Y, pt.Z);
			return pt;  // Unchanged if the wall isn't axis aligned.
		}

		/// <summary>
		/// The first point of each cluster seeds it, and output follows the order in which clusters
		/// first appear.
		/// </summary>
		public static List<MergedDimPoint> MergeDimPoints(List<DimPoint> points)
		{
			Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(MergeDimPoints)}");
			var merged = new List<MergedDimPoint>();

			foreach (var dp in points)
			{
				if (!TryMergeIntoExisting(dp, merged))
					merged.Add(new MergedDimPoint(dp.Point, new List<string> { dp.Orientation }, dp.IsWall));
			}
			return merged;
		}
		/// <summary>
		/// The first existing point within a strict 0.5 on both X and Y wins; Z is ignored.
		/// </summary>
		private static bool TryMergeIntoExisting(DimPoint dp, List<MergedDimPoint> existing)
		{
			Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(TryMergeIntoExisting)}");
			foreach (var mp in existing)
			{
				if (System.Math.Abs(mp.Point.X - dp.Point.X) < 0.5 &&
					System.Math.Abs(mp.Point.Y - dp.Point.Y) < 0.5)
				{
					MergeInto(mp, dp);
					return true;
				}
			}
			return false;
		}
		/// <summary>
		/// Orientations are added before TrueCornerPoint runs, so that method already sees dp's
		/// side. Once IsWall becomes true it stays true.
		/// </summary>
		private static void MergeInto(MergedDimPoint mp, DimPoint dp)
		{
			Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(MergeInto)}");
			if (!mp.Orientations.Contains(dp.Orientation))
				mp.Orientations.Add(dp.Orientation);
			if (dp.IsWall) mp.IsWall = true;
			mp.Point = TrueCornerPoint(mp, dp);
		}

		/// <summary>
		/// A Left/Right point supplies X and a Front/Back point supplies Y, and Z comes from the
		/// existing point. For example, mp (10.2,20) Front plus dp (10,20.3) Left gives (10,20).
		/// Two points whose sides are on the same axis leave the point unchanged.
		/// </summary>
		private static XYZ TrueCornerPoint(MergedDimPoint mp, DimPoint dp)
		{
			Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(TrueCornerPoint)}");
			bool hasHorz = mp.Orientations.Any(IsHorzOrientation);
			bool hasVert = mp.Orientations.Any(IsVertOrientation);

			if (hasHorz && IsVertOrientation(dp.Orientation))
				return new XYZ(dp.Point.X, mp.Point.Y, mp.Point.Z);

			if (hasVert && IsHorzOrientation(dp.Orientation))
				return new XYZ(mp.Point.X, dp.Point.Y, mp.Point.Z);

			return mp.Point;
		}

		private static bool IsHorzOrientation(string o)
		{
			Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(IsHorzOrientation)}");
			return o == "Front" || o == "Back";
		}
		private static bool IsVertOrientation(string o)
		{
			Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(IsVertOrientation)}");
			return o == "Left" || o == "Right";
		}
	}
}
