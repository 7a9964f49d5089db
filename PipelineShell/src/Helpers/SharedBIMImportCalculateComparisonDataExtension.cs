/*
 * Fills a BIMImportCalculateComparisonData from a SharedBIMImportCalculateComparisonData, in that
 * direction only. The id list is taken over as is. The unmodified and elevation option lists are
 * rebuilt element by element through the matching per-item CopyData extensions.
 */
namespace PipelineShell.Helpers
{
    #region Usings

    using System.Collections.Generic;
    using System.Linq;
    using global::Pipeline.Shared.DataTypes.Entities;
    using global::Pipeline.Shared.DataTypes.DTO;
    using ZENRERO.Pipeline.SharedLib;

    #endregion Usings

    internal static class SharedBIMImportCalculateComparisonDataExtension
    {
        internal static void CopyData(this BIMImportCalculateComparisonData import, SharedBIMImportCalculateComparisonData pImport)
        {
            // A null source leaves the target untouched, including any null lists it already has,
            // because the empty-list defaults below are never reached.
            if (pImport == null) return;

            #region BIMImportIds

            // Guarantees a non-null list when the source has none; when the source has one, the
            // assignment below replaces this default. The source list itself is stored, so both
            // objects then share it.
            if (import.BIMImportIds == null) import.BIMImportIds = new List<int>();
            if (pImport.BIMImportIds != null)
            {
                import.BIMImportIds = pImport.BIMImportIds;
            }
            #endregion BIMImportIds

            #region UnmodifiedOptions

            if (import.UnmodifiedOptions == null) import.UnmodifiedOptions = new List<BIMImportCalculateComparisonUnmodifiedOptionsData>();
            if (pImport.UnmodifiedOptions != null)
            {
                import.UnmodifiedOptions = pImport.UnmodifiedOptions.Select(x =>
                {
                    // Each element gets a fresh target filled by the per-item CopyData, and the
                    // list the target held before is dropped. For example, 3 old entries and 2
                    // source entries leave exactly 2.
                    var s = new BIMImportCalculateComparisonUnmodifiedOptionsData();
                    s.CopyData(x);
                    return s;
                }).ToList();
            }
            #endregion UnmodifiedOptions

            #region ElevationOptions

            if (import.ElevationOptions == null) import.ElevationOptions = new List<BIMImportCalculateComparisonElevationOptionsData>();
            if (pImport.ElevationOptions != null)
            {
                import.ElevationOptions = pImport.ElevationOptions.Select(x =>
                {
                    var s = new BIMImportCalculateComparisonElevationOptionsData();
                    s.CopyData(x);
                    return s;
                }).ToList();
            }
            #endregion ElevationOptions
        }
    }
}
