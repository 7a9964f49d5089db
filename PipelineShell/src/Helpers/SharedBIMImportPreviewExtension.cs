/*
 * Fills a SharedBIMImportPreview from the entity preview, in that direction only. It copies the
 * import id, then builds the missing options, products and styles item by item through their
 * CopyData extensions. The list of missing uses is taken over as is.
 */
using System.Collections.Generic;
using ZENRERO.Pipeline.SharedLib;

namespace PipelineShell.Helpers
{
    internal static class SharedBIMImportPreviewExtension
    {
        internal static void CopyData(this SharedBIMImportPreview SharedBIMImportPreview, global::Pipeline.Shared.DataTypes.Entities.BIMImportPreview preview)
        {
            // A null source leaves every list on the target untouched, whether null or not.
            if (preview == null) return;

            #region Properties

            SharedBIMImportPreview.BIMImportId = preview.BIMImportId;
            #endregion Properties

            #region Complex Properties

            // These three lists are appended to rather than replaced, so items already in the
            // target stay. For example, a target with 2 missing options and a source with 3 ends
            // with 5.
            if (SharedBIMImportPreview.BIMImportPreviewMissingOptions == null) SharedBIMImportPreview.BIMImportPreviewMissingOptions = new List<SharedBIMImportPreviewMissingOption>();
            if (preview.BIMImportPreviewMissingOptions != null)
            {
                foreach (var missingOption in preview.BIMImportPreviewMissingOptions)
                {
                    var s = new SharedBIMImportPreviewMissingOption();
                    s.CopyData(missingOption);
                    SharedBIMImportPreview.BIMImportPreviewMissingOptions.Add(s);
                }
            }
            if (SharedBIMImportPreview.BIMImportPreviewMissingProducts == null) SharedBIMImportPreview.BIMImportPreviewMissingProducts = new List<SharedBIMImportPreviewMissingProduct>();
            if (preview.BIMImportPreviewMissingProducts != null)
            {
                foreach (var missingProduct in preview.BIMImportPreviewMissingProducts)
                {
                    var s = new SharedBIMImportPreviewMissingProduct();
                    s.CopyData(missingProduct);
                    SharedBIMImportPreview.BIMImportPreviewMissingProducts.Add(s);
                }
            }
            if (SharedBIMImportPreview.BIMImportPreviewMissingStyles == null) SharedBIMImportPreview.BIMImportPreviewMissingStyles = new List<SharedBIMImportPreviewMissingStyle>();
            if (preview.BIMImportPreviewMissingStyles != null)
            {
                foreach (var missingStyle in preview.BIMImportPreviewMissingStyles)
                {
                    var s = new SharedBIMImportPreviewMissingStyle();
                    s.CopyData(missingStyle);
                    SharedBIMImportPreview.BIMImportPreviewMissingStyles.Add(s);
                }
            }
            // Missing uses are strings, so no per-item copy is made and the source list itself is
            // assigned. Afterwards the preview and the entity refer to the same list object, so a
            // change through one shows in the other.
            if (SharedBIMImportPreview.BIMImportPreviewMissingUses == null) SharedBIMImportPreview.BIMImportPreviewMissingUses = new List<string>();
            if (preview.BIMImportPreviewMissingUses != null)
            {
                SharedBIMImportPreview.BIMImportPreviewMissingUses = preview.BIMImportPreviewMissingUses;
            }
            #endregion Complex Properties
        }
    }
}
