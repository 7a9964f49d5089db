/*
 * Copies OptionName and Condition from a shared unmodified-options item onto the target; the
 * comparison-data copy uses it for each UnmodifiedOptions element.
 */
namespace PipelineShell.Helpers
{
    #region Usings

    using global::Pipeline.Shared.DataTypes.Entities;
    using global::Pipeline.Shared.DataTypes.DTO;
    using ZENRERO.Pipeline.SharedLib;

    #endregion Usings

    internal static class SharedBIMImportCalculateComparisonUnmodifiedOptionsDataExtension
    {
        internal static void CopyData(this BIMImportCalculateComparisonUnmodifiedOptionsData import, SharedBIMImportCalculateComparisonUnmodifiedOptionsData pImport)
        {
            // A null source changes nothing on the target.
            if (pImport == null) return;

            #region OptionName

            import.OptionName = pImport.OptionName;
            #endregion OptionName

            #region Condition

            import.Condition = pImport.Condition;
            #endregion Condition
        }
    }
}
