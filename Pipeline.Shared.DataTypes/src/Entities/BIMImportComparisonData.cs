/*
 * Carries the input for a comparison calculation across BIM imports: the ids of the imports, plus
 * two lists of option rules, one pairing options with conditions and one tying elevations to
 * included options. No member sets EmitDefaultValue, so under DataContractSerializer null lists
 * and strings are still written as nil elements.
 */
using System.Collections.Generic;
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    /// <summary>
    /// XmlRoot renames the XML document element to BIMImports, while the data contract name stays
    /// the class name, so the two serializers name the root differently.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    [XmlRoot("BIMImports")]
    public class BIMImportCalculateComparisonData
    {

        [System.Runtime.Serialization.DataMember]
        [XmlElement]
        public List<int> BIMImportIds {get;set;}


        /// <summary>
        /// Each entry pairs an option name with a condition string; neither is validated here.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        [XmlElement]
        public List<BIMImportCalculateComparisonUnmodifiedOptionsData> UnmodifiedOptions { get; set; }


        [System.Runtime.Serialization.DataMember]
        [XmlElement]
        public List<BIMImportCalculateComparisonElevationOptionsData> ElevationOptions { get; set; }
    }

    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportCalculateComparisonUnmodifiedOptionsData
    {
        [System.Runtime.Serialization.DataMember]
        [XmlElement]
        public string OptionName { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlElement]
        public string Condition { get; set; }
    }

    /// <summary>
    /// Each entry links an elevation name to an included option name and that option's condition,
    /// all held as plain text.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportCalculateComparisonElevationOptionsData
    {
        [System.Runtime.Serialization.DataMember]
        [XmlElement]
        public string ElevationName { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlElement]
        public string IncludedOptionName { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlElement]
        public string IncludedOptionCondition { get; set; }
    }
}
