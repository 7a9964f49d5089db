/*
 * Copies a missing option's name and code from the entity onto the shared preview item. The
 * preview copy calls it once per missing option, and a null source changes nothing.
 */
using ZENRERO.Pipeline.SharedLib;

namespace PipelineShell.Helpers
{
    internal static class SharedBIMImportPreviewMissingOptionExtension
    {
        internal static void CopyData(this SharedBIMImportPreviewMissingOption SharedBIMImportPreviewMissingOption, global::Pipeline.Shared.DataTypes.Entities.BIMImportPreviewMissingOption missingOption)
        {
            if (missingOption == null) return;

            #region Properties

            SharedBIMImportPreviewMissingOption.BIMImportOption_Name = missingOption.BIMImportOption_Name;
            SharedBIMImportPreviewMissingOption.BIMImportOption_Code = missingOption.BIMImportOption_Code;
            #endregion Properties
        }
    }
}
