/*
 * Copies the elevation name and the included option's name and condition from a shared
 * elevation-options item onto the target item. The comparison-data copy calls it for each element
 * when it rebuilds ElevationOptions.
 */
namespace PipelineShell.Helpers
{
    #region Usings

    using global::Pipeline.Shared.DataTypes.Entities;
    using global::Pipeline.Shared.DataTypes.DTO;
    using ZENRERO.Pipeline.SharedLib;

    #endregion Usings

    internal static class SharedBIMImportCalculateComparisonElevationOptionsDataExtension
    {
        internal static void CopyData(this BIMImportCalculateComparisonElevationOptionsData import, SharedBIMImportCalculateComparisonElevationOptionsData pImport)
        {
            // With a null source, all three target fields keep their earlier values.
            if (pImport == null) return;

            #region ElevationName

            import.ElevationName = pImport.ElevationName;
            #endregion ElevationName

            #region IncludedOptionName

            import.IncludedOptionName = pImport.IncludedOptionName;
            #endregion IncludedOptionName

            #region IncludedOptionCondition

            import.IncludedOptionCondition = pImport.IncludedOptionCondition;
            #endregion IncludedOptionCondition
        }
    }
}
