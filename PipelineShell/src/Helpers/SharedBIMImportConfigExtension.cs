/*
 * Maps a BIM import config both ways between SharedBIMImportConfig and the entity BIMImportConfig.
 * Each direction copies Name, Code and Description, then rebuilds Options as new objects through
 * the option CopyData in the same direction. That option copy in turn copies the option's Config,
 * so the copy nests as deep as the source objects go.
 */
using System.Collections.Generic;
using System.Linq;
using ZENRERO.Pipeline.SharedLib;

namespace PipelineShell.Helpers
{
    internal static class SharedBIMImportConfigExtension
    {
        internal static void CopyData(this SharedBIMImportConfig SharedBIMImportConfig, global::Pipeline.Shared.DataTypes.Entities.BIMImportConfig bimImportConfig)
	    {
		    // With a null source nothing is written, and a null Options list on the target stays
		    // null.
		    if (bimImportConfig == null) return;

		    #region Properties

		    SharedBIMImportConfig.Name = bimImportConfig.Name;
		    SharedBIMImportConfig.Code = bimImportConfig.Code;
		    SharedBIMImportConfig.Description = bimImportConfig.Description;
		    #endregion Properties

		    #region Options

		    // Leaves an empty list when the source has no Options; otherwise the rebuilt list
		    // replaces it. For example, 4 old options and 1 source option end as 1 newly built
		    // option.
		    if (SharedBIMImportConfig.Options == null) SharedBIMImportConfig.Options = new List<SharedBIMImportOption>();
		    if (bimImportConfig.Options != null)
		    {
			    SharedBIMImportConfig.Options = bimImportConfig.Options.Select(option =>
			    {
				    var s = new SharedBIMImportOption();
				    s.CopyData(option);
				    return s;
			    }).ToList();
		    }
		    #endregion Options
	    }
	    internal static void CopyData(this global::Pipeline.Shared.DataTypes.Entities.BIMImportConfig bimImportConfig, SharedBIMImportConfig SharedBIMImportConfig)
	    {
		    if (SharedBIMImportConfig == null) return;

		    #region Properties

		    bimImportConfig.Name = SharedBIMImportConfig.Name;
		    bimImportConfig.Code = SharedBIMImportConfig.Code;
		    bimImportConfig.Description = SharedBIMImportConfig.Description;
		    #endregion Properties

		    #region Options

		    if (bimImportConfig.Options == null) bimImportConfig.Options = new List<global::Pipeline.Shared.DataTypes.Entities.BIMImportOption>();
		    if (SharedBIMImportConfig.Options != null)
		    {
			    bimImportConfig.Options = SharedBIMImportConfig.Options.Select(pOption =>
			    {
				    var s = new global::Pipeline.Shared.DataTypes.Entities.BIMImportOption();
				    s.CopyData(pOption);
				    return s;
			    }).ToList();
		    }
		    #endregion Options
	    }
    }
}
