/*
 * Maps a whole BIM import both ways between SharedBIMImport and the entity BIMImport. Each
 * direction copies ten scalar fields, from Id through AssetName, by plain assignment. It then
 * rebuilds the Configs, Options and Products lists by creating a new element per source item and
 * calling that element type's CopyData in the same direction. The nested copies reach further
 * down, since configs carry options and options carry a config.
 */
using System.Collections.Generic;
using System.Linq;
using ZENRERO.Pipeline.SharedLib;

namespace PipelineShell.Helpers
{
    internal static class SharedBIMImportExtension
    {
        /// <summary>
        /// The extended SharedBIMImport is the target and the entity is the source; the source's
        /// values overwrite the target's, and the source is only read.
        /// </summary>
        internal static void CopyData(this SharedBIMImport SharedBIMImport, global::Pipeline.Shared.DataTypes.Entities.BIMImport import)
        {
            // A null source returns before any field is set, so the target keeps its old scalars
            // and any null lists.
            if (import == null) return;

            #region Id

            // Id is copied like any other field, so a target that had a different Id takes on the
            // source's.
            SharedBIMImport.Id = import.Id;
            #endregion Id

            #region ImportName

            SharedBIMImport.ImportName = import.ImportName;
            #endregion ImportName

            #region ImportDate

            SharedBIMImport.ImportDate = import.ImportDate;
            #endregion ImportDate

            #region AssetType

            SharedBIMImport.AssetType = import.AssetType;
            #endregion AssetType

            #region ImportSourceType

            SharedBIMImport.ImportSourceType = import.ImportSourceType;
            #endregion ImportSourceType

            #region ImportType

            SharedBIMImport.ImportType = import.ImportType;
            #endregion ImportType

            #region SourceName

            SharedBIMImport.SourceName = import.SourceName;
            #endregion SourceName

            #region AssetId

            SharedBIMImport.AssetId = import.AssetId;
            #endregion AssetId

            #region AssetNumber

            SharedBIMImport.AssetNumber = import.AssetNumber;
            #endregion AssetNumber

            #region AssetName

            SharedBIMImport.AssetName = import.AssetName;
            #endregion AssetName

            #region Configs

            // All three lists follow one rule. A null target list first gets an empty one, so the
            // list is non-null afterwards; if the source list is present, a new list of fresh
            // copies replaces it. For example, null target and null source give an empty list,
            // while 2 target configs and 5 source configs give 5 new configs and drop the old 2.
            if (SharedBIMImport.Configs == null) SharedBIMImport.Configs = new List<SharedBIMImportConfig>();
            if (import.Configs != null)
            {
                // ToList runs the projection at once, so every element is copied during this call
                // rather than on later enumeration.
                SharedBIMImport.Configs = import.Configs.Select(config =>
                {
                    var s = new SharedBIMImportConfig();
                    s.CopyData(config);
                    return s;
                }).ToList();

            }
            #endregion Configs

            #region Options

            if (SharedBIMImport.Options == null) SharedBIMImport.Options = new List<SharedBIMImportOption>();
            if (import.Options != null)
            {
                SharedBIMImport.Options = import.Options.Select(option =>
                {
                    var s = new SharedBIMImportOption();
                    s.CopyData(option);
                    return s;
                }).ToList();
            }
            #endregion Options

            #region Products

            // Product elements are filled by SharedBIMImportProduct's own CopyData, which decides
            // what fields are carried over.
            if (SharedBIMImport.Products == null) SharedBIMImport.Products = new List<SharedBIMImportProduct>();
            if (import.Products != null)
            {
                SharedBIMImport.Products = import.Products.Select(product =>
                {
                    var s = new SharedBIMImportProduct();
                    s.CopyData(product);
                    return s;
                }).ToList();
            }
            #endregion Products
        }

        /// <summary>
        /// In the reverse direction the entity import is the target and the SharedBIMImport is the
        /// source, with the same fields and list rules. After it runs, the entity's scalar fields
        /// hold the same values as the shared object's.
        /// </summary>
        internal static void CopyData(this global::Pipeline.Shared.DataTypes.Entities.BIMImport import, SharedBIMImport SharedBIMImport)
        {
            // A null source leaves the entity as it was.
            if (SharedBIMImport == null) return;

            #region Id

            import.Id = SharedBIMImport.Id;
            #endregion Id

            #region ImportName

            import.ImportName = SharedBIMImport.ImportName;
            #endregion ImportName

            #region ImportDate

            import.ImportDate = SharedBIMImport.ImportDate;
            #endregion ImportDate

            #region AssetType

            import.AssetType = SharedBIMImport.AssetType;
            #endregion AssetType

            #region ImportSourceType

            import.ImportSourceType = SharedBIMImport.ImportSourceType;
            #endregion ImportSourceType

            #region ImportType

            import.ImportType = SharedBIMImport.ImportType;
            #endregion ImportType

            #region SourceName

            import.SourceName = SharedBIMImport.SourceName;
            #endregion SourceName

            #region AssetId

            import.AssetId = SharedBIMImport.AssetId;
            #endregion AssetId

            #region AssetNumber

            import.AssetNumber = SharedBIMImport.AssetNumber;
            #endregion AssetNumber

            #region AssetName

            import.AssetName = SharedBIMImport.AssetName;
            #endregion AssetName

            #region Configs

            // Entity lists get the same default-then-replace treatment, and each element is copied
            // through the entity type's CopyData with the shared item as source.
            if (import.Configs == null) import.Configs = new List<global::Pipeline.Shared.DataTypes.Entities.BIMImportConfig>();
            if (SharedBIMImport.Configs != null)
            {
                import.Configs = SharedBIMImport.Configs.Select(pConfig =>
                {
                    var s = new global::Pipeline.Shared.DataTypes.Entities.BIMImportConfig();
                    s.CopyData(pConfig);
                    return s;
                }).ToList();
            }
            #endregion Configs

            #region Options

            if (import.Options == null) import.Options = new List<global::Pipeline.Shared.DataTypes.Entities.BIMImportOption>();
            if (SharedBIMImport.Options != null)
            {
                import.Options = SharedBIMImport.Options.Select(pOption =>
                {
                    var s = new global::Pipeline.Shared.DataTypes.Entities.BIMImportOption();
                    s.CopyData(pOption);
                    return s;
                }).ToList();
            }
            #endregion Options

            #region Products

            if (import.Products == null) import.Products = new List<global::Pipeline.Shared.DataTypes.Entities.BIMImportProduct>();
            if (SharedBIMImport.Products != null)
            {
                import.Products = SharedBIMImport.Products.Select(pProduct =>
                {
                    var s = new global::Pipeline.Shared.DataTypes.Entities.BIMImportProduct();
                    s.CopyData(pProduct);
                    return s;
                }).ToList();
            }
            #endregion Products
        }
    }
}
