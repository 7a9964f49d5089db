/*
 * Copies a missing style, as its manufacturer and style pair, from the entity onto the shared
 * preview item. The preview copy calls it per missing style, and a null source leaves the target
 * as it was.
 */
using ZENRERO.Pipeline.SharedLib;

namespace PipelineShell.Helpers
{
    internal static class SharedBIMImportPreviewMissingStyleExtension
    {
        internal static void CopyData(this SharedBIMImportPreviewMissingStyle SharedBIMImportPreviewMissingStyle, global::Pipeline.Shared.DataTypes.Entities.BIMImportPreviewMissingStyle missingStyle)
        {
            if (missingStyle == null) return;

            #region Properties

            SharedBIMImportPreviewMissingStyle.BIMImportProduct_Manufacturer = missingStyle.BIMImportProduct_Manufacturer;
            SharedBIMImportPreviewMissingStyle.BIMImportProduct_Style = missingStyle.BIMImportProduct_Style;
            #endregion Properties
        }
    }
}
