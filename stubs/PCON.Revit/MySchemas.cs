// Stand-in for PCON.Revit.MySchemas of the Pipeline Connect add-in: the extensible-storage layout the add-in
// writes on Project Information when a project is linked to a Pipeline asset (a house).
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace PCON.Revit
{
    public static class MySchemas
    {
        private static readonly Guid PipelineAssetGuid = new Guid("{3C6F0B5E-7D2A-4E1B-9A44-6B0F2C8D1E57}");

        /// <summary>
        /// PipelineAssetID (an element-id field holding the asset's Pipeline id), PipelineAssetCode,
        /// PipelineAssetName and PipelineAssetType ("House" for a house asset).
        /// </summary>
        public static Schema PipelineAssetSchema()
        {
            var existing = Schema.Lookup(PipelineAssetGuid);
            if (existing != null) return existing;
            var builder = new SchemaBuilder(PipelineAssetGuid);
            builder.SetReadAccessLevel(AccessLevel.Public);
            builder.SetWriteAccessLevel(AccessLevel.Public);
            builder.SetSchemaName("PipelineAsset");
            builder.AddSimpleField("PipelineAssetID", typeof(ElementId));
            builder.AddSimpleField("PipelineAssetCode", typeof(string));
            builder.AddSimpleField("PipelineAssetName", typeof(string));
            builder.AddSimpleField("PipelineAssetType", typeof(string));
            return builder.Finish();
        }

        /// <summary>
        /// The asset entity on the document's Project Information, or null when the project is not linked.
        /// </summary>
        internal static Entity GetPipelineAsset(Document doc)
        {
            var entity = doc.ProjectInformation?.GetEntity(PipelineAssetSchema());
            return entity != null && entity.IsValid() ? entity : null;
        }
    }
}
