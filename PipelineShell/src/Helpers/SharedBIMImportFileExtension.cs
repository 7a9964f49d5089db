/*
 * Copies a BIM import file entity into its SharedBIMImportFile counterpart: four scalar fields,
 * then the nested import through SharedBIMImport's CopyData.
 */
using ZENRERO.Pipeline.SharedLib;

namespace PipelineShell.Helpers
{
    internal static class SharedBIMImportFileExtension
    {
        internal static void CopyData(this SharedBIMImportFile pImportFile, global::Pipeline.Shared.DataTypes.Entities.BIMImportFile importFile)
        {
            if (importFile == null) return;

            #region Properties

            pImportFile.FileName = importFile.FileName;
            pImportFile.TypeName = importFile.TypeName;
            pImportFile.SourceName = importFile.SourceName;
            pImportFile.ImportDate = importFile.ImportDate;
            #endregion Properties

            #region Complex Properties

            // BIMImport is non-null afterwards even when the source file has no import. The nested
            // CopyData returns on a null source and leaves this new, empty object in place.
            if (pImportFile.BIMImport == null) pImportFile.BIMImport = new SharedBIMImport();
            pImportFile.BIMImport.CopyData(importFile.BIMImport);
            #endregion Complex Properties
        }
    }
}
