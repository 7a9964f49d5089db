/*
 * Groups four lists of records under one import id, named as missing options, products, styles and
 * uses. Each record copies names from the imported data, and product records add int ids beside
 * them. Every member is written on output, including zero ids and null strings.
 */
using System.Collections.Generic;
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportPreview
    {
        /// <summary>
        /// All four lists start empty, so code building a preview can Add without null checks. A
        /// preview read by DataContractSerializer skips this constructor, so a list absent from the
        /// data or sent as nil stays null.
        /// </summary>
        public BIMImportPreview()
        {
            BIMImportPreviewMissingOptions = new List<BIMImportPreviewMissingOption>();
            BIMImportPreviewMissingProducts = new List<BIMImportPreviewMissingProduct>();
            BIMImportPreviewMissingStyles = new List<BIMImportPreviewMissingStyle>();
            BIMImportPreviewMissingUses = new List<string>();
        }

        [System.Runtime.Serialization.DataMember]
        public int BIMImportId { get; set; }

        [System.Runtime.Serialization.DataMember]
        public List<BIMImportPreviewMissingOption> BIMImportPreviewMissingOptions { get; set; }

        [System.Runtime.Serialization.DataMember]
        public List<BIMImportPreviewMissingProduct> BIMImportPreviewMissingProducts { get; set; }

        [System.Runtime.Serialization.DataMember]
        public List<BIMImportPreviewMissingStyle> BIMImportPreviewMissingStyles { get; set; }

        [System.Runtime.Serialization.DataMember]
        public List<string> BIMImportPreviewMissingUses { get; set; }
    }

    /// <summary>
    /// Each int id sits beside the imported text it goes with, for example Manufacturers_Id with
    /// BIMImportProduct_Manufacturer. No EmitDefaultValue is set, so an id of 0 is still written.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportPreviewMissingProduct
    {
        [System.Runtime.Serialization.DataMember]
        public string BIMImportProduct_Name { get; set; }

        /// <summary>
        /// BuildingPhases_Id has no text partner in this record, unlike the manufacturer, style and
        /// unit ids.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int BuildingPhases_Id { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int Manufacturers_Id { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BIMImportProduct_Manufacturer { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int Styles_Id { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BIMImportProduct_Style { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BIMImportProduct_Description { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int Units_Id { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BIMImportProduct_Unit { get; set; }

    }

    /// <summary>
    /// Identifies an option by the name and code taken from the import.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportPreviewMissingOption
    {
        [System.Runtime.Serialization.DataMember]
        public string BIMImportOption_Name { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BIMImportOption_Code { get; set; }

    }

    /// <summary>
    /// Holds both manufacturer and style text, so a style is identified by the pair rather than by
    /// its name alone.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportPreviewMissingStyle
    {
        [System.Runtime.Serialization.DataMember]
        public string BIMImportProduct_Manufacturer { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BIMImportProduct_Style { get; set; }

    }

    /// <summary>
    /// Same pair of names as BIMImportPreviewMissingStyle under different member names, so the two
    /// wire forms are not interchangeable.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportStyle
    {

        [System.Runtime.Serialization.DataMember]
        public string BIMImportStyleName { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BIMImportManufacturerName { get; set; }
    }
}
