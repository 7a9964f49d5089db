/*
 * Maps a BIM import option both ways between SharedBIMImportOption and the entity BIMImportOption.
 * Five scalar fields are copied by assignment. The owning Config is then copied through the config
 * CopyData in the same direction, which goes on to copy that config's Options.
 */
using ZENRERO.Pipeline.SharedLib;

namespace PipelineShell.Helpers
{
    internal static class SharedBIMImportOptionExtension
    {
        internal static void CopyData(this SharedBIMImportOption pImportOption, global::Pipeline.Shared.DataTypes.Entities.BIMImportOption importOption)
	    {
		    if (importOption == null) return;

		    #region Properties

		    pImportOption.Name = importOption.Name;
		    pImportOption.Code = importOption.Code;
		    pImportOption.Description = importOption.Description;
		    pImportOption.Abbreviation = importOption.Abbreviation;
		    pImportOption.Condition = importOption.Condition;
		    #endregion Properties

		    #region Complex Properties

		    // An existing Config is reused and overwritten in place rather than replaced. A
		    // missing one is created first, so Config is non-null afterwards; if the source option
		    // has no Config, it stays empty.
		    if (pImportOption.Config == null) pImportOption.Config = new SharedBIMImportConfig();
		    pImportOption.Config.CopyData(importOption.Config);
		    #endregion Complex Properties
	    }

	    internal static void CopyData(this global::Pipeline.Shared.DataTypes.Entities.BIMImportOption importOption, SharedBIMImportOption pImportOption)
	    {
		    if (pImportOption == null) return;

		    #region Properties

		    importOption.Name = pImportOption.Name;
		    importOption.Code = pImportOption.Code;
		    importOption.Description = pImportOption.Description;
		    importOption.Abbreviation = pImportOption.Abbreviation;
		    importOption.Condition = pImportOption.Condition;
		    #endregion Properties

		    #region Complex Properties

		    if (importOption.Config == null) importOption.Config = new global::Pipeline.Shared.DataTypes.Entities.BIMImportConfig();
		    importOption.Config.CopyData(pImportOption.Config);
		    #endregion Complex Properties
	    }
    }
}
