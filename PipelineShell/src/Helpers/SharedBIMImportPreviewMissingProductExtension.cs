/*
 * Copies one missing product from the entity onto the shared preview item, in nine assignments.
 * They cover the product's manufacturer, name, style, description and unit, plus the phase,
 * manufacturer, style and unit id fields.
 */
using ZENRERO.Pipeline.SharedLib;

namespace PipelineShell.Helpers
{
    internal static class SharedBIMImportPreviewMissingProductExtension
    {
        internal static void CopyData(this SharedBIMImportPreviewMissingProduct SharedBIMImportPreviewMissingProduct, global::Pipeline.Shared.DataTypes.Entities.BIMImportPreviewMissingProduct missingProduct)
        {
            // A null source returns before any assignment, so either all nine fields are set or
            // none is.
            if (missingProduct == null) return;

            #region Properties

            SharedBIMImportPreviewMissingProduct.BIMImportProduct_Manufacturer = missingProduct.BIMImportProduct_Manufacturer;
            SharedBIMImportPreviewMissingProduct.BIMImportProduct_Name = missingProduct.BIMImportProduct_Name;
            SharedBIMImportPreviewMissingProduct.BIMImportProduct_Style = missingProduct.BIMImportProduct_Style;
            // The id fields are copied as they are, with no lookup or check against the text
            // fields around them.
            SharedBIMImportPreviewMissingProduct.BuildingPhases_Id = missingProduct.BuildingPhases_Id;
            SharedBIMImportPreviewMissingProduct.Manufacturers_Id = missingProduct.Manufacturers_Id;
            SharedBIMImportPreviewMissingProduct.Styles_Id = missingProduct.Styles_Id;
            SharedBIMImportPreviewMissingProduct.BIMImportProduct_Description = missingProduct.BIMImportProduct_Description;
            SharedBIMImportPreviewMissingProduct.Units_Id = missingProduct.Units_Id;
            SharedBIMImportPreviewMissingProduct.BIMImportProduct_Unit = missingProduct.BIMImportProduct_Unit;
            #endregion Properties
        }
    }
}
