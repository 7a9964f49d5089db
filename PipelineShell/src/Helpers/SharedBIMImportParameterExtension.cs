/*
 * Copies Name and Value of a BIM import parameter by plain assignment, in either direction between
 * SharedBIMImportParameter and the entity type.
 */
using ZENRERO.Pipeline.SharedLib;

namespace PipelineShell.Helpers
{
    internal static class SharedBIMImportParameterExtension
    {
        internal static void CopyData(this SharedBIMImportParameter pParameter, global::Pipeline.Shared.DataTypes.Entities.BIMImportParameter parameter)
        {
            // Each direction returns early on a null source, leaving the target's Name and Value
            // as they were.
            if (parameter == null) return;

            #region Properties

            pParameter.Name = parameter.Name;
            pParameter.Value = parameter.Value;
            #endregion Properties
        }

        internal static void CopyData(this global::Pipeline.Shared.DataTypes.Entities.BIMImportParameter parameter, SharedBIMImportParameter pParameter)
        {
            if (pParameter == null) return;

            #region Properties

            parameter.Name = pParameter.Name;
            parameter.Value = pParameter.Value;
            #endregion Properties
        }
    }
}
