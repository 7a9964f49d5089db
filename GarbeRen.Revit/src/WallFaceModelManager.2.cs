using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Manages <see cref="WallFaceModel"/> instances and the logic to create them
    /// from autodesk wall model data. Provides helpers for
    /// overlap checks, coincidence filtering and sorting wall faces by orientation.
    /// All operations are logged using the static <see cref="Logger"/>
    /// class. The <see cref="WallFaceModels"/> property exposes internal state for
    /// further manipulation.
    /// </summary>
    public class WallFaceModelManager
    {
        private readonly List<WallFaceModel> _wallFaceModels;
        private readonly int _chunkSize;

        /// <summary>
        /// Gets the collection of wall face models created by this instance. The returned
        /// list is the internal field, so callers can add/remove items freely but should be
        /// aware that multiple concurrent users may see differing state.
        /// </summary>
        public List<WallFaceModel> WallFaceModels => _wallFaceModels;

        /// <summary>
        /// Initializes an empty list of wall face models to be updated by calling
        /// AddWallFaceModels. The chunk size is used when checking for coincident wall faces.
        /// </summary>
        public WallFaceModelManager(int chunkSize = 0)
        {
            _wallFaceModels = new List<WallFaceModel>();
            _chunkSize = chunkSize;
        }

        /// <summary>
        /// Determines whether two <see cref="Curve"/> instances intersect such that they
        /// fully overlap as defined by Revit's <c>Curve.Intersect</c> results.
        /// </summary>
        /// <param name="curve1">First curve.</param>
        /// <param name="curve2">Second curve.</param>
        /// <returns>
        /// <c>true</c> if the curves intersect with <see cref="SetComparisonResult.Overlap"/> result;
        /// otherwise <c>false</c>.
        /// </returns>
        public static bool CurvesOverlap(Curve curve1, Curve curve2)
        {
            Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(CurvesOverlap)}");

            // The intersection result is disposed at the end of the method.
            using var intResult = curve1.Intersect(curve2, CurveIntersectResultOption.Detailed);

            if (intResult is null) return false;

            // Subset, Superset and Disjoint results all return false.
            return intResult.Result == SetComparisonResult.Overlap ? true : false;
        }

        /// <summary>
        /// Prepares a temporary wall face model without adding it to the manager.
        /// This allows concurrent threads to do the heavy geometry processing
        /// in parallel before locking to add the results.
        /// </summary>
        /// <param name="doc">Active Revit document used to lookup wall side faces</param>
        /// <param name="wm"></param>
        /// <param name="wallTypeDimModes">Wall type dimension mode table</param>
        /// <param name="vm"></param>
        /// <param name="horz">True if the dim line is horizontal</param>
        /// <param name="checkCoincident">Wall faces only created if neither side is coincident with a wall face already held by the manager</param>
        /// <returns>A list of wall face models created from the specified wall information</returns>
        private List<WallFaceModel> PrepareWallFaceModels(
            Document doc,
            WallModel wm,
            List<WallTypeModel> wallTypeDimModes,
            ViewModel vm,
            bool horz,
            bool checkCoincident = false
        )
        {
            Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(PrepareWallFaceModels)}");

            var models = new List<WallFaceModel>();
            // Both side-face lists are read at index 0 only, so a wall with no interior or
            // exterior side face throws here. The caller catches that per wall.
            IList<Reference> intWallRefs = HostObjectUtils.GetSideFaces(wm.wall, ShellLayerType.Interior);
            IList<Reference> extWallRefs = HostObjectUtils.GetSideFaces(wm.wall, ShellLayerType.Exterior);

            // Only the first face of each side is used to position the wall. Any further faces of
            // that side are passed on to the resolver but not compared.
            Face intFace = doc.GetElement(intWallRefs[0]).GetGeometryObjectFromReference(intWallRefs[0]) as Face;
            Face extFace = doc.GetElement(extWallRefs[0]).GetGeometryObjectFromReference(extWallRefs[0]) as Face;

            XYZ intXYZ;

            XYZ extXYZ;

            if (horz)
            {
                // Only the coordinate along the dimension line is kept and the other axes are
                // zeroed. Two faces at the same X therefore count as coincident for a horizontal
                // line, whatever their Y or Z.
                intXYZ = new XYZ(intFace.EdgeLoops[0][0].AsCurve().GetEndPoint(0).X, 0, 0);
                extXYZ = new XYZ(extFace.EdgeLoops[0][0].AsCurve().GetEndPoint(0).X, 0, 0);
            }

            else
            {
                intXYZ = new XYZ(0, intFace.EdgeLoops[0][0].AsCurve().GetEndPoint(0).Y, 0);
                extXYZ = new XYZ(0, extFace.EdgeLoops[0][0].AsCurve().GetEndPoint(0).Y, 0);
            }

            // Short-circuit evaluation means IsCoincident, and its chunk-size check, only runs
            // when checkCoincident is true. Otherwise the wall is always processed.
            if ((checkCoincident && !IsCoincident(intXYZ, extXYZ, horz)) || !checkCoincident)
            {
                var resolver = new IntAutoDimWallModeResolver();
                var mode = resolver.ResolveDimMode(wm, wallTypeDimModes, vm);

                // If the wall is skipped as coincident, an empty list is returned and the manager
                // stays unchanged.
                models = resolver.GetWallFaceModels(doc, wm, mode, intWallRefs, extWallRefs);
            }

            return models;
        }

        /// <summary>Creates the wall face models of a wall and adds them to the manager</summary>
        /// <param name="doc">Active Revit document used to lookup wall side faces</param>
        /// <param name="wm"></param>
        /// <param name="wallTypeDimModes">Wall type dimension mode table</param>
        /// <param name="vm"></param>
        /// <param name="horz">True if the dim line is horizontal</param>
        public void AddWallFaceModels(
            Document doc,
            WallModel wm,
            List<WallTypeModel> wallTypeDimModes,
            ViewModel vm,
            bool horz
        )
        {
            Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(AddWallFaceModels)}");

            var wfModels = PrepareWallFaceModels(doc, wm, wallTypeDimModes, vm, horz);

            Add(wfModels);
        }

        /// <summary>Creates the wall face models of a wall and adds them to the manager, unless its internal or external wall face is coincident with a wall face already held by the manager.</summary>
        /// <param name="doc">Active Revit document used to lookup wall side faces</param>
        /// <param name="wm"></param>
        /// <param name="wallTypeDimModes">Wall type dimension mode table</param>
        /// <param name="vm"></param>
        /// <param name="horz">True if the dim line is horizontal</param>
        public void AddWallFaceModelsIfNotCoincident(
            Document doc,
            WallModel wm,
            List<WallTypeModel> wallTypeDimModes,
            ViewModel vm,
            bool horz
        )
        {
            Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(AddWallFaceModelsIfNotCoincident)}");

            var wfModels = PrepareWallFaceModels(doc, wm, wallTypeDimModes, vm, horz, true);

            Add(wfModels);
        }

        private bool IsCoincident(XYZ intXYZ, XYZ extXYZ, bool horz)
        {
            Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(IsCoincident)}");

            // A zero chunk size would cause a divide by zero in GetChunks, so it is rejected here
            // before any grouping happens.
            if(_chunkSize == 0)
                throw new InvalidOperationException("Chunk size must be greater than zero to check for coincident wall faces.");

            foreach (var chunk in GetChunks())
            {
                foreach (var wfModel in chunk)
                {
                    XYZ coinXYZ = wfModel.GetComparisonXyz(horz);

                    // IsAlmostEqualTo compares within Revit's tolerance. A match on either the
                    // interior or the exterior face is enough to treat the whole wall as
                    // coincident.
                    if (intXYZ.IsAlmostEqualTo(coinXYZ) || extXYZ.IsAlmostEqualTo(coinXYZ)) return true;
                }
            }

            return false;
        }

        private void Add(IEnumerable<WallFaceModel> wfModels)
        {
            Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(Add)}");
 
            // Only writes through Add are locked. Reads through WallFaceModels and the coincidence
            // scan in IsCoincident take no lock.
            lock (_wallFaceModels)
            {
                _wallFaceModels.AddRange(wfModels);
            }
        }

        private IEnumerable<List<WallFaceModel>> GetChunks()
        {
            Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(GetChunks)}");

            // Items are grouped by index divided by the chunk size. With a chunk size of 15 and 40
            // models, the chunks hold indices 0-14, 15-29 and 30-39. The query is lazy and reads
            // the list each time it is enumerated.
            return _wallFaceModels
                .Select((wfm, index) => new { wfm, index })
                .GroupBy(x => x.index / _chunkSize)
                .Select(g => g.Select(x => x.wfm).ToList());
        }

        /// <summary>
        /// Sorts a collection of wall face models according to their layout orientation.
        /// Horizontal dimension lines keep the x-coordinate ordering, while vertical
        /// ones use the y-coordinate. Exposed as a static helper so that other
        /// components can reuse the sorting logic without constructing a manager instance.
        /// </summary>
        /// <param name="wallFaceModels">List of wall face models to be sorted.</param>
        /// <param name="horz">
        /// <c>true</c> for a horizontal dim line (the list is sorted by the x-coordinate);
        /// <c>false</c> for a vertical dim line (the list is sorted by the y-coordinate).
        /// </param>
        /// <returns>Sorted list of wall face models.</returns>
        public static List<WallFaceModel> SortWallFaceModelsByOrientation(List<WallFaceModel> wallFaceModels, bool horz)
        {
            Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(SortWallFaceModelsByOrientation)}");

            // OrderBy is stable, so faces with equal coordinates keep their input order. A new
            // list is returned and the input list is not reordered.
            return horz
                ? wallFaceModels.OrderBy(wfm => wfm.face.EdgeLoops[0][0].AsCurve().GetEndPoint(0).X).ToList()
                : wallFaceModels.OrderBy(wfm => wfm.face.EdgeLoops[0][0].AsCurve().GetEndPoint(0).Y).ToList();
        }

        /// <summary>
        /// Determines the coincident walls in a specific zone line direction
        /// </summary>
        /// <param name="doc">Active Revit document used to lookup wall side faces</param>
        /// <param name="qWallModels">Walls that are striking the query zone line along its direction</param>
        /// <param name="ceRefLine">First and/or last data entry of the query zone line</param>
        /// <param name="WallTypeDimModes">Wall type dimension mode table</param>
        /// <param name="vm"></param>
        /// <param name="Horz">True if the dim line is horizontal</param>
        /// <param name="DimLineZ">Z coordinate of the dimension reference line</param>
        /// <returns>A list of wall face models that are coincident with a specific zone line</returns>
        public static List<WallFaceModel> GetCoincidentWallFaceModels(
            Document doc,
            List<WallModel> qWallModels,
            CurveElement ceRefLine,
            List<WallTypeModel> WallTypeDimModes,
            ViewModel vm,
            bool Horz,
            double DimLineZ)
        {
            Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(GetCoincidentWallFaceModels)}");

            // The chunk size must be non-zero, because AddWallFaceModelsIfNotCoincident runs the
            // coincidence check, which throws on zero. One manager serves all the walls, so a wall
            // whose face lies where an earlier wall's face lies is left out.
            WallFaceModelManager WfManagerC = new WallFaceModelManager(15);
            List<WallFaceModel> coincidentWallFaceModels = WfManagerC.WallFaceModels;

            foreach (WallModel wm in qWallModels)
            {
                try
                {
                    XYZ WallStartPt = (wm.curve).GetEndPoint(0);
                    XYZ WallEndPt = (wm.curve).GetEndPoint(1);
                    // The wall end points are moved to the dimension line's Z so the overlap test
                    // compares both curves at the same height. A wall whose start and end project
                    // to the same point makes CreateBound throw, and that wall is then skipped.
                    XYZ WallStartPtRefLine = new XYZ(WallStartPt.X, WallStartPt.Y, DimLineZ);
                    XYZ WallEndPtRefLine = new XYZ(WallEndPt.X, WallEndPt.Y, DimLineZ);
                    Line wallLine = Line.CreateBound(WallStartPtRefLine, WallEndPtRefLine);

                    // Only an Overlap result counts as striking the line. Crossings at a single
                    // point are ignored.
                    if (CurvesOverlap(ceRefLine.GeometryCurve, wallLine))
                    {
                        WfManagerC.AddWallFaceModelsIfNotCoincident(doc, wm, WallTypeDimModes, vm, Horz);
                    }
                }

                catch (Exception ex)
                {
                    // These calls set and then clear the Visual Basic runtime's Err state around
                    // the logging.
                    ProjectData.SetProjectError(ex);
                    Logger.LogWarning(ex);
                    ProjectData.ClearProjectError();
                }
            }

            return coincidentWallFaceModels;
        }
    }
}
