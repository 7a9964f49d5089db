using System;
using System.Collections.Generic;
using System.Linq;
using GarbeRen.Common.Extensions;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;
public class WallFaceModelManager
{
    private readonly List<WallFaceModel> _wallFaceModels;
    private readonly int _chunkSize;
    public List<WallFaceModel> WallFaceModels => _wallFaceModels;

    /// <summary>
    /// A zero chunk size is accepted here but makes AddWallFaceModelsIfNotCoincident throw.
    /// </summary>
    public WallFaceModelManager(int chunkSize = 0)
    {
        _wallFaceModels = new List<WallFaceModel>();
        _chunkSize = chunkSize;
    }

    public static bool CurvesOverlap(Curve curve1, Curve curve2)
    {
        Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(CurvesOverlap)}");

        // Overlap means the curves share a segment, so a single crossing point returns false.
        using (CurveIntersectResult curveIntersectResult = curve1.Intersect(curve2, CurveIntersectResultOption.Detailed))
            return curveIntersectResult is not null && curveIntersectResult.Result == SetComparisonResult.Overlap;
    }

    private List<WallFaceModel> PrepareWallFaceModels(Document doc, WallModel wm, List<WallTypeModel> wallTypeDimModes, ViewModel vm, bool horz, bool checkCoincident = false)
    {
        Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(PrepareWallFaceModels)}");

        var wallFaceModel = new List<WallFaceModel>();

        var intSideFaces = HostObjectUtils.GetSideFaces(wm.wall, ShellLayerType.Interior);
        var extSideFaces = HostObjectUtils.GetSideFaces(wm.wall, ShellLayerType.Exterior);

        // Only the first reference on each side is used to locate the wall.
        Face intFace = doc.GetElement(intSideFaces[0]).GetGeometryObjectFromReference(intSideFaces[0]) as Face,
             extFace = doc.GetElement(extSideFaces[0]).GetGeometryObjectFromReference(extSideFaces[0]) as Face;

        XYZ intXYZ, extXYZ;
        // Only one axis is kept, so IsCoincident compares face positions along X or Y alone,
        // within the IsAlmostEqualTo tolerance.
        if (horz)
        {
            intXYZ = new XYZ(intFace.EdgeLoops[0][0].AsCurve().GetEndPoint(0).X, 0, 0);
            extXYZ = new XYZ(extFace.EdgeLoops[0][0].AsCurve().GetEndPoint(0).X, 0, 0);
        }
        else
        {
            intXYZ = new XYZ(0, intFace.EdgeLoops[0][0].AsCurve().GetEndPoint(0).Y, 0);
            extXYZ = new XYZ(0, extFace.EdgeLoops[0][0].AsCurve().GetEndPoint(0).Y, 0);
        }

        // This reads as (checkCoincident && !IsCoincident) || !checkCoincident, so faces are
        // resolved unless a coincidence check was requested and found a match.
        if (checkCoincident && !IsCoincident(intXYZ, extXYZ, horz) || !checkCoincident)
        {
            IIntAutoDimWallModeResolver intAutoDimModeResolver = new IntAutoDimWallModeResolver();
            var intAutoDimWallMode = intAutoDimModeResolver.ResolveDimMode(wm, wallTypeDimModes, vm);
            wallFaceModel = intAutoDimModeResolver.GetWallFaceModels(doc, wm, intAutoDimWallMode, intSideFaces, extSideFaces);
        }

        return wallFaceModel;
    }

    public void AddWallFaceModels(Document doc, WallModel wm, List<WallTypeModel> wallTypeDimModes, ViewModel vm, bool horz)
    {
        Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(AddWallFaceModels)}");

        var wfm = PrepareWallFaceModels(doc, wm, wallTypeDimModes, vm, horz);

        Add(wfm);
    }

    public void AddWallFaceModelsIfNotCoincident(Document doc, WallModel wm, List<WallTypeModel> wallTypeDimModes, ViewModel vm, bool horz)
    {
        Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(AddWallFaceModelsIfNotCoincident)}");

        var wfm = PrepareWallFaceModels(doc, wm, wallTypeDimModes, vm, horz, true);

        Add(wfm);
    }

    private bool IsCoincident(XYZ intXYZ, XYZ extXYZ, bool horz)
    {
        Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(IsCoincident)}");

        // GetChunks divides each index by the chunk size, so zero must be rejected before it runs.
        if (_chunkSize == 0) throw new InvalidOperationException("Chunk size must be greater than zero to check for coincident wall faces.");

        foreach (List<WallFaceModel> wfmChunk in GetChunks())
        {
            foreach (WallFaceModel wfm in wfmChunk)
            {
                XYZ comparisonxyz = wfm.GetComparisonXyz(horz);
                if (intXYZ.IsAlmostEqualTo(comparisonxyz) || extXYZ.IsAlmostEqualTo(comparisonxyz)) return true;
            }
        }

        return false;
    }

    private void Add(IEnumerable<WallFaceModel> wfModels)
    {
        Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(Add)}");

        // The lock keeps concurrent Add calls from interleaving AddRange on the shared list.
        lock (_wallFaceModels)
            _wallFaceModels.AddRange(wfModels);
    }

    private IEnumerable<List<WallFaceModel>> GetChunks()
    {
        Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(GetChunks)}");

        var wfms = _wallFaceModels;
        // With a chunk size of 15, indices 0 to 14 form chunk 0 and indices 15 to 29 form chunk 1.
        var indexedModels = wfms.Select((wfm, index) => new { wfm, index }).GroupBy(x => x.index / _chunkSize);
        IEnumerable<List<WallFaceModel>> chunks = indexedModels.Select(g => g.Select(x => x.wfm).ToList());

        return chunks;
    }

    public static List<WallFaceModel> SortWallFaceModelsByOrientation(List<WallFaceModel> wallFaceModels, bool horz)
    {
        Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(SortWallFaceModelsByOrientation)}");

        // Faces are ordered by the first point of their first edge; ties keep input order, and a
        // new list is returned.
        if (horz)
            return wallFaceModels.OrderBy(wfm => wfm.face.EdgeLoops[0][0].AsCurve().GetEndPoint(0).X).ToList();
        else
            return wallFaceModels.OrderBy(wfm => wfm.face.EdgeLoops[0][0].AsCurve().GetEndPoint(0).Y).ToList();
    }

    public static List<WallFaceModel> GetCoincidentWallFaceModels(Document doc, List<WallModel> qWallModels, CurveElement ceRefLine, List<WallTypeModel> WallTypeDimModes, ViewModel vm, bool Horz, double DimLineZ)
    {
        Logger.LogDebug($"{nameof(WallFaceModelManager)}.{nameof(GetCoincidentWallFaceModels)}");

        // One manager serves all the walls, so a wall whose face lies where an earlier wall's face
        // lies is left out.
        var wfmMgr = new WallFaceModelManager(15);
        var coincidentWallFaceModels = wfmMgr.WallFaceModels;

        // A failure on one wall, such as Line.CreateBound rejecting ends that are too close
        // together, is logged and that wall is skipped.
        foreach (WallModel wallModel in qWallModels)
        {
            try
            {
                XYZ wmS = wallModel.curve.GetEndPoint(0), wmE = wallModel.curve.GetEndPoint(1);
                // Both ends are moved to the dimension line's height so the overlap test compares
                // plan positions only.
                XYZ wmSFlatZ = new XYZ(wmS.X, wmS.Y, DimLineZ), wmEFlatZ = new XYZ(wmE.X, wmE.Y, DimLineZ);

                var flatCurve = Line.CreateBound(wmSFlatZ, wmEFlatZ);

                if (CurvesOverlap(ceRefLine.GeometryCurve, flatCurve))
                {
                    wfmMgr.AddWallFaceModelsIfNotCoincident(doc, wallModel, WallTypeDimModes, vm, Horz);
                }
            }
            catch (Exception ex)
            {
                // The VB error state is set for the log call and cleared afterwards.
                ProjectData.SetProjectError(ex);
                Exception exception = ex;
                Logger.LogWarning(exception);
                ProjectData.ClearProjectError();
            }
        }

        return coincidentWallFaceModels;
    }
}
