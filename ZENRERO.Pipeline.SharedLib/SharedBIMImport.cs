using System.Collections.Generic;

namespace ZENRERO.Pipeline.SharedLib
{
    /// <summary>
    /// A BIM import: the products, options and configurations taken from a model.
    /// </summary>
    public class SharedBIMImport
    {
        public int Id { get; set; }
        public string ImportName { get; set; }
        public string ImportDate { get; set; }
        public string AssetType { get; set; }
        public string ImportSourceType { get; set; }
        public string ImportType { get; set; }
        public string SourceName { get; set; }
        public int AssetId { get; set; }
        public string AssetNumber { get; set; }
        public string AssetName { get; set; }
        public List<SharedBIMImportConfig> Configs { get; set; }
        public List<SharedBIMImportOption> Options { get; set; }
        public List<SharedBIMImportProduct> Products { get; set; }
    }

    /// <summary>
    /// A configuration of a BIM import and its options.
    /// </summary>
    public class SharedBIMImportConfig
    {
        public string Name { get; set; }
        public string Code { get; set; }
        public string Description { get; set; }
        public List<SharedBIMImportOption> Options { get; set; }
    }

    /// <summary>
    /// An option of a BIM import.
    /// </summary>
    public class SharedBIMImportOption
    {
        public string Name { get; set; }
        public string Code { get; set; }
        public string Description { get; set; }
        public string Abbreviation { get; set; }
        public string Condition { get; set; }
        public SharedBIMImportConfig Config { get; set; }
    }

    /// <summary>
    /// A product counted in a BIM import.
    /// </summary>
    public class SharedBIMImportProduct
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public string Level { get; set; }
        public string SKU { get; set; }
        public string Unit { get; set; }
        public decimal Quantity { get; set; }
        public string Use { get; set; }
        public string Phase { get; set; }
        public string Style { get; set; }
        public string Manufacturer { get; set; }
        public SharedBIMImportConfig Config { get; set; }
        public SharedBIMImportOption Option { get; set; }
        public List<SharedBIMImportParameter> Parameters { get; set; }
        public List<SharedBIMImportProductElementIds> ElementIds { get; set; }
    }

    /// <summary>
    /// A named parameter value of a product.
    /// </summary>
    public class SharedBIMImportParameter
    {
        public string Name { get; set; }
        public string Value { get; set; }
    }

    /// <summary>
    /// The id of a model element a product was counted from.
    /// </summary>
    public class SharedBIMImportProductElementIds
    {
        public string Value { get; set; }
    }

    /// <summary>
    /// A BIM import as a file the Pipeline keeps for a house.
    /// </summary>
    public class SharedBIMImportFile
    {
        public string FileName { get; set; }
        public string TypeName { get; set; }
        public string SourceName { get; set; }
        public string ImportDate { get; set; }
        public SharedBIMImport BIMImport { get; set; }
    }

    /// <summary>
    /// What the Pipeline lacks to take a BIM import.
    /// </summary>
    public class SharedBIMImportPreview
    {
        public int BIMImportId { get; set; }
        public List<string> BIMImportPreviewMissingUses { get; set; }
        public List<SharedBIMImportPreviewMissingOption> BIMImportPreviewMissingOptions { get; set; }
        public List<SharedBIMImportPreviewMissingProduct> BIMImportPreviewMissingProducts { get; set; }
        public List<SharedBIMImportPreviewMissingStyle> BIMImportPreviewMissingStyles { get; set; }
    }

    /// <summary>
    /// An option of the import the Pipeline does not know.
    /// </summary>
    public class SharedBIMImportPreviewMissingOption
    {
        public string BIMImportOption_Name { get; set; }
        public string BIMImportOption_Code { get; set; }
    }

    /// <summary>
    /// A product of the import the Pipeline does not know.
    /// </summary>
    public class SharedBIMImportPreviewMissingProduct
    {
        public string BIMImportProduct_Manufacturer { get; set; }
        public string BIMImportProduct_Name { get; set; }
        public string BIMImportProduct_Style { get; set; }
        public string BIMImportProduct_Description { get; set; }
        public string BIMImportProduct_Unit { get; set; }
        public int BuildingPhases_Id { get; set; }
        public int Manufacturers_Id { get; set; }
        public int Styles_Id { get; set; }
        public int Units_Id { get; set; }
    }

    /// <summary>
    /// A style of the import the Pipeline does not know.
    /// </summary>
    public class SharedBIMImportPreviewMissingStyle
    {
        public string BIMImportProduct_Manufacturer { get; set; }
        public string BIMImportProduct_Style { get; set; }
    }

    /// <summary>
    /// The imports to compare and the options to compare them under.
    /// </summary>
    public class SharedBIMImportCalculateComparisonData
    {
        public List<int> BIMImportIds { get; set; }
        public List<SharedBIMImportCalculateComparisonUnmodifiedOptionsData> UnmodifiedOptions { get; set; }
        public List<SharedBIMImportCalculateComparisonElevationOptionsData> ElevationOptions { get; set; }
    }

    /// <summary>
    /// An option left as it is in a comparison.
    /// </summary>
    public class SharedBIMImportCalculateComparisonUnmodifiedOptionsData
    {
        public string OptionName { get; set; }
        public string Condition { get; set; }
    }

    /// <summary>
    /// An option included with an elevation in a comparison.
    /// </summary>
    public class SharedBIMImportCalculateComparisonElevationOptionsData
    {
        public string ElevationName { get; set; }
        public string IncludedOptionName { get; set; }
        public string IncludedOptionCondition { get; set; }
    }

    /// <summary>
    /// A comparison group of a house and its options.
    /// </summary>
    public class SharedComparisonGroup
    {
        public string ImportComparisonGroups_CompareTo { get; set; }
        public string ImportComparisonGroups_Id { get; set; }
        public string ImportComparisonGroups_Condition { get; set; }
        public string Houses_Id { get; set; }
        public string Options_Id { get; set; }
        public List<SharedComparisonGroupOption> Options { get; set; }
    }

    /// <summary>
    /// An option of a comparison group.
    /// </summary>
    public class SharedComparisonGroupOption
    {
        public int Id { get; set; }
        public string Code { get; set; }
        public string Condition { get; set; }
        public string Group { get; set; }
    }
}
