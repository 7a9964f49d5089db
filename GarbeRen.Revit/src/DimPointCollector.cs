/*
 * Collects dimension points for the perimeter walls in a plan: wall corners, places where a
 * non-perimeter wall meets a perimeter wall, and door or window inserts. Corners come from a
 * union-find grouping of walls whose centerline ends lie within 0.5 of each other. Each endpoint
 * is then paired with perpendicular walls in the same group, repeats are dropped by a string key,
 * and a point is kept only when no other same-side wall lies beyond it. T-connection and opening
 * points are moved onto the wall's core face through DimPointMerger.ProjectPointToCoreFace.
 */
using Autodesk.Revit.DB;
using System.Collections.Generic;
using System.Linq;
using GarbeRen.Revit.Models;
using System;

namespace GarbeRen.Revit
{
	public class DimPointCollector
	{
		public DimPointCollector()
		{

		}

		/// <summary>
		/// Tests both centerline ends of every perimeter wall (index 0 is CenterP1, 1 is CenterP2)
		/// against every wall in that wall's own group. processedCorners is shared across the whole
		/// loop, so a corner key accepted once is refused afterwards.
		/// </summary>
		public static List<DimPoint> CollectCornerPoints(List<ExtWallSeg> perimeterWalls)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(CollectCornerPoints)}");
			var result = new List<DimPoint>();
			var processedCorners = new HashSet<string>();
			// Every input wall gets an entry, so the indexer below cannot miss. Limiting the
			// search to one group keeps separate buildings from forming corners with each other.
			var buildingMap = GroupIntoBuildings(perimeterWalls);

			foreach (var ws in perimeterWalls)
			{
				var building = buildingMap[ws];
				for (int endpointIdx = 0; endpointIdx <= 1; endpointIdx++)
				{
					var centerPt = endpointIdx == 0 ? ws.CenterP1 : ws.CenterP2;

					foreach (var other in building)
					{
						AddCornerIfShared(ws, other, centerPt, endpointIdx, building, processedCorners, result);
					}
				}
			}
			return result;
		}
		/// <summary>
		/// The guards run in order: same wall, parallel walls, ends not touching, key already seen.
		/// The key is recorded only after the geometric checks pass. The corner takes X from the
		/// vertical wall's core and Y from the horizontal wall's core. For example, a vertical core
		/// at X=10 and a horizontal core at Y=20 give (10,20). One candidate is then tried per wall
		/// side.
		/// </summary>
		private static void AddCornerIfShared(
			ExtWallSeg ws, 
			ExtWallSeg other, 
			XYZ centerPt, 
			int endpointIndex, 
			List<ExtWallSeg> buildingWalls,
			HashSet<string> processedCorners,
			List<DimPoint> dimPoints)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(AddCornerIfShared)}");
			if (other == ws) return;
			if (other.IsHorz == ws.IsHorz) return;
			if (!SharesCornerEndpoint(centerPt, other)) return;
			if (!processedCorners.Add(CornerKey(ws, other, endpointIndex))) return; // duplicate corner — skip

			var horzWall = ws.IsHorz ? ws : other;
			var vertWall = ws.IsVert ? ws : other;

			// Corner coordinates from core faces.
			var cornerPt = new XYZ(vertWall.CoreP1.X, horzWall.CoreP1.Y, ws.CoreP1.Z);

			AddDimPointIfClear(cornerPt, horzWall.Side, buildingWalls, horzWall, vertWall, dimPoints);
			AddDimPointIfClear(cornerPt, vertWall.Side, buildingWalls, horzWall, vertWall, dimPoints);
		}
		/// <summary>
		/// Ordering the two ids makes the key independent of which wall is ws. For example, ids 42
		/// and 17 with endpoint 1 give "17-42-1".
		/// </summary>
		private static string CornerKey(ExtWallSeg a, ExtWallSeg b, int endpointIndex)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(CornerKey)}");
			long idA = a.Wall.Id.Value;
			long idB = b.Wall.Id.Value;
			return Math.Min(idA, idB) + "-" + Math.Max(idA, idB) + "-" + endpointIndex;
		}

		/// <summary>
		/// buildingWalls from the caller arrives here as perimeterWalls, so only walls of the same
		/// group can block the point.
		/// </summary>
		private static void AddDimPointIfClear(
			XYZ cornerPt,
			string side,
			List<ExtWallSeg> perimeterWalls,
			ExtWallSeg horzWall,
			ExtWallSeg vertWall,
			List<DimPoint> dimPoints)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(AddDimPointIfClear)}");
			if (!DimPointHelpers.IsOrientationBlocked(cornerPt, side, perimeterWalls, horzWall, vertWall))
			{
				dimPoints.Add(new DimPoint(cornerPt, side, isWall: true));
			}
		}
		/// <summary>
		/// Uses a square box test on X and Y only, ignoring Z. The comparison is strict, so a gap
		/// of exactly 0.5 does not count as shared.
		/// </summary>
		private static bool SharesCornerEndpoint(XYZ centerPt, ExtWallSeg other)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(SharesCornerEndpoint)}");
			if (Math.Abs(other.CenterP1.X - centerPt.X) < 0.5 && Math.Abs(other.CenterP1.Y - centerPt.Y) < 0.5)
				return true;
			if (Math.Abs(other.CenterP2.X - centerPt.X) < 0.5 && Math.Abs(other.CenterP2.Y - centerPt.Y) < 0.5)
				return true;
			return false;
		}

		/// <summary>
		/// Considers only walls that List.Contains does not find in perimeterWalls. Both ends of
		/// each such wall are tested against every perimeter wall with a tolerance of 1.0. No
		/// deduplication happens here.
		/// </summary>
		public static List<DimPoint> CollectTConnectionPoints(
			List<ExtWallSeg> wallSegs,
			List<ExtWallSeg> perimeterWalls)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(CollectTConnectionPoints)}");
			var result = new List<DimPoint>();

			foreach (var perpWall in wallSegs)
			{
				if (perimeterWalls.Contains(perpWall)) continue;

				var endpoints = new[] { perpWall.CenterP1, perpWall.CenterP2 };
				foreach (var centerEndPt in endpoints)
				{
					foreach (var mainWall in perimeterWalls)
					{
						AddTConnectionIfConnected(perpWall, mainWall, centerEndPt, tolerance: 1.0, result);
					}
				}
			}
			return result;
		}

		/// <summary>
		/// The end must lie within the tolerance of a perpendicular main wall's centerline. It is
		/// first shifted to a face of the perpendicular wall's core and then snapped onto the main
		/// wall's core face. The result is a point on the main wall's side at the edge of the
		/// joining wall.
		/// </summary>
		private static void AddTConnectionIfConnected(
			ExtWallSeg perpWall,
			ExtWallSeg mainWall,
			XYZ centerEndPt,
			double tolerance,
			List<DimPoint> dimPoints)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(AddTConnectionIfConnected)}");
			if (mainWall == perpWall) return;
			if (mainWall.IsHorz == perpWall.IsHorz) return;

			if (!DimPointHelpers.IsPointNearSegment(
				centerEndPt, mainWall.CenterP1, mainWall.CenterP2, tolerance)) return;

			// Point on the exterior face.
			var extPt = ExteriorFacePoint(perpWall, mainWall, centerEndPt);

			// Project onto the core face to produce the final dim line point.
			var pt = DimPointMerger.ProjectPointToCoreFace(extPt, mainWall);
			dimPoints.Add(new DimPoint(pt, mainWall.Side, isWall: true));
		}
		/// <summary>
		/// Offsets the end across the perpendicular wall's thickness by half its core width. The
		/// sign follows the main wall's exterior direction, and a zero direction counts as
		/// positive. For example, a horizontal wall at Y=5 with core width 0.6 and ExtDirY&gt;0
		/// gives Y=5.3.
		/// </summary>
		private static XYZ ExteriorFacePoint(ExtWallSeg perpWall, ExtWallSeg mainWall, XYZ centerEndPt)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(ExteriorFacePoint)}");
			double halfW = CoreHalfWidth(perpWall.Wall);
			if (perpWall.IsHorz)
			{
				double y = (mainWall.ExtDirY < 0)
					? centerEndPt.Y - halfW
					: centerEndPt.Y + halfW;
				return new XYZ(centerEndPt.X, y, centerEndPt.Z);
			}
			else
			{
				double x = (mainWall.ExtDirX < 0)
					? centerEndPt.X - halfW
					: centerEndPt.X + halfW;
				return new XYZ(x, centerEndPt.Y, centerEndPt.Z);
			}
		}
		/// <summary>
		/// zMin and zMax start at the double extremes, so if the view range cannot be read, no
		/// height filter applies. FindInserts can return ids that are not doors or windows;
		/// TryGetOpeningPoint filters those out.
		/// </summary>
		public static List<DimPoint> CollectOpeningPoints(
			Document doc,
			View view,
			List<ExtWallSeg> perimeterWalls)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(CollectOpeningPoints)}");
			var result = new List<DimPoint>();

			double zMin = double.MinValue;
			double zMax = double.MaxValue;
			GetOpeningZRange(doc, view, ref zMin, ref zMax);

			foreach (var ws in perimeterWalls)
			{
				ICollection<ElementId> insertIds = ws.Wall.FindInserts(true, false, true, true);
				if (insertIds == null) continue;

				foreach (ElementId id in insertIds)
				{
					var pt = TryGetOpeningPoint(doc, id, ws, zMin, zMax);
					if (pt != null)
						result.Add(pt);
				}
			}
			return result;
		}
		/// <summary>
		/// Accepts only family instances in the door or window category that have a point location,
		/// with a Z inside the view range widened by 0.1. For example, a range of 0..4 accepts Z
		/// from -0.1 to 4.1. The point is snapped to the host wall's core face and marked isWall
		/// false.
		/// </summary>
		private static DimPoint TryGetOpeningPoint(
			Document doc,
			ElementId insertId,
			ExtWallSeg ws,
			double zMin,
			double zMax)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(TryGetOpeningPoint)}");
			var insertElem = doc.GetElement(insertId) as FamilyInstance;
			if (insertElem == null) return null;
			if (!IsDoorOrWindow(insertElem)) return null;
			if (!(insertElem.Location is LocationPoint locPt)) return null;
			if (locPt.Point.Z < zMin - 0.1 || locPt.Point.Z > zMax + 0.1) return null;

			var opening_corePt = DimPointMerger.ProjectPointToCoreFace(locPt.Point, ws);
			return new DimPoint(opening_corePt, ws.Side, isWall: false);
		}
		/// <summary>
		/// A null category is rejected before the category id is cast to BuiltInCategory.
		/// </summary>
		private static bool IsDoorOrWindow(FamilyInstance insertElem)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(IsDoorOrWindow)}");
			var cat = insertElem.Category;
			if (cat == null) return false;
			var bic = (BuiltInCategory)cat.Id.Value;
			return bic == BuiltInCategory.OST_Doors || bic == BuiltInCategory.OST_Windows;
		}
		/// <summary>
		/// The range runs from the bottom clip plane up to the cut plane, each taken as a level
		/// elevation plus an offset. A level id that does not resolve to a Level falls back to the
		/// view's GenLevel. Non-plan views, or views without a GenLevel, leave the caller's values
		/// untouched. Any exception is logged as a warning and swallowed.
		/// </summary>
		private static void GetOpeningZRange(
			Document doc,
			View view,
			ref double zMin,
			ref double zMax)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(GetOpeningZRange)}");
			var vp = view as ViewPlan;
			if (vp == null || vp.GenLevel == null) return;

			try
			{
				var vr = vp.GetViewRange();
				var bottomLevel = doc.GetElement(vr.GetLevelId(PlanViewPlane.BottomClipPlane)) as Level ?? vp.GenLevel;
				var topLevel = doc.GetElement(vr.GetLevelId(PlanViewPlane.CutPlane)) as Level ?? vp.GenLevel;

				zMin = bottomLevel.Elevation + vr.GetOffset(PlanViewPlane.BottomClipPlane);
				zMax = topLevel.Elevation + vr.GetOffset(PlanViewPlane.CutPlane);
			}
			catch
			{
				Logger.LogWarning($"{nameof(DimPointCollector)}.{nameof(GetOpeningZRange)}: Failed to read view range for view {view.Id}. Using default min/max Z.");
			}
		}
		/// <summary>
		/// Runs union-find over list indices, testing all n(n-1)/2 pairs. For each group, one List
		/// is built and the same instance is stored for every member. For example, if A–B and B–C
		/// share ends and D touches none, then A, B and C map to [A,B,C] and D maps to [D].
		/// </summary>
		private static Dictionary<ExtWallSeg, List<ExtWallSeg>> GroupIntoBuildings(List<ExtWallSeg> walls)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(GroupIntoBuildings)}");
			int n = walls.Count;
			var parent = new int[n];
			for (int k = 0; k < n; k++) parent[k] = k;

			for (int a = 0; a < n; a++)
				for (int b = a + 1; b < n; b++)
				{
					if (!WallsShareEndpoint(walls[a], walls[b])) continue;
					int ra = FindRoot(parent, a);
					int rb = FindRoot(parent, b);
					if (ra != rb) parent[rb] = ra;
				}

			var components = new Dictionary<int, List<ExtWallSeg>>();
			var wallToComponent = new Dictionary<ExtWallSeg, List<ExtWallSeg>>();
			for (int i = 0; i < n; i++)
			{
				int root = FindRoot(parent, i);
				if (!components.ContainsKey(root)) components[root] = new List<ExtWallSeg>();
				components[root].Add(walls[i]);
			}
			for (int i = 0; i < n; i++)
				wallToComponent[walls[i]] = components[FindRoot(parent, i)];

			return wallToComponent;
		}

		/// <summary>
		/// Walks up to the root, then makes a second pass that points every node on the path
		/// straight at the root, which shortens later lookups.
		/// </summary>
		private static int FindRoot(int[] parent, int i)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(FindRoot)}");
			int root = i;
			while (parent[root] != root) root = parent[root];
			int node = i;
			while (parent[node] != root) { int next = parent[node]; parent[node] = root; node = next; }
			return root;
		}

		/// <summary>
		/// Sums the core layer widths and halves the total. For example, core layers of 0.4 and 0.2
		/// give 0.3. It falls back to half the full wall width when there is no compound structure
		/// or the core sum is not positive.
		/// </summary>
		private static double CoreHalfWidth(Wall w)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(CoreHalfWidth)}");
			var cs = w.WallType.GetCompoundStructure();
			if (cs == null) return w.Width / 2.0;
			double coreW = 0.0;
			int first = cs.GetFirstCoreLayerIndex();
			int last = cs.GetLastCoreLayerIndex();
			for (int li = first; li <= last; li++) coreW += cs.GetLayerWidth(li);
			if (coreW <= 0) return w.Width / 2.0;
			return coreW / 2.0;
		}
		/// <summary>
		/// Reports true if any of the four end pairings falls within 0.5 on both X and Y.
		/// </summary>
		private static bool WallsShareEndpoint(ExtWallSeg a, ExtWallSeg b)
		{
			Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(WallsShareEndpoint)}");
			XYZ[] aPts = { a.CenterP1, a.CenterP2 };
			XYZ[] bPts = { b.CenterP1, b.CenterP2 };
			for (int ai = 0; ai < 2; ai++)
				for (int bi = 0; bi < 2; bi++)
					if (Math.Abs(aPts[ai].X - bPts[bi].X) < 0.5 &&
						Math.Abs(aPts[ai].Y - bPts[bi].Y) < 0.5) return true;
			return false;
		}
	}
}
