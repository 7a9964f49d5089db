/*
 * Copies the Value of a product's element ids in either direction between
 * SharedBIMImportProductElementIds and the entity type.
 */
using ZENRERO.Pipeline.SharedLib;

namespace PipelineShell.Helpers
{
    internal static class SharedBIMImportProductElementIdsExtension
    {
        internal static void CopyData(this SharedBIMImportProductElementIds pElementIds, global::Pipeline.Shared.DataTypes.Entities.BIMImportProductElementIds elementIds)
        {
            // Both directions return early when the source is null, leaving the target's Value
            // unchanged.
            if (elementIds == null) return;

            #region Properties

            pElementIds.Value = elementIds.Value;
            #endregion Properties
        }

        internal static void CopyData(this global::Pipeline.Shared.DataTypes.Entities.BIMImportProductElementIds elementIds, SharedBIMImportProductElementIds pElementIds)
        {
            if (pElementIds == null) return;

            #region Properties

            elementIds.Value = pElementIds.Value;
            #endregion Properties
        }
    }
}
