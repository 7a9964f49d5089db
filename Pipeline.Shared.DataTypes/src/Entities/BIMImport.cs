/*
 * Describes one BIM import as a serializable tree. A BIMImport header with asset and source fields
 * holds lists of configs, options and products, and each product can carry parameters, element ids
 * and links to a config and an option. Every class is a data contract with an empty namespace, and
 * most members also carry XmlElement, so the same objects can go through DataContractSerializer or
 * XmlSerializer. All members set EmitDefaultValue to false, so under DataContractSerializer nulls,
 * zero ints and a zero Quantity are left out of the output and read back as defaults. Only
 * BIMImportParameter has logic: a constructor default for Value.
 */
using System.Collections.Generic;
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    /// <summary>
    /// XmlRoot names the XmlSerializer document element BIMImport, and DataContractSerializer takes
    /// its root name from the class name, which is the same here.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    [XmlRoot("BIMImport")]
    public class BIMImport
    {
        /// <summary>
        /// With EmitDefaultValue false an Id of 0 is not written, so an import with Id 0
        /// round-trips with no Id element and reads back as 0.
        /// </summary>
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public int Id { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string ImportName { get; set; }


        /// <summary>
        /// ImportDate is a string, so no date parsing or culture formatting happens here and the
        /// text is passed through unchanged.
        /// </summary>
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string ImportDate { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string AssetType { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string ImportSourceType { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string ImportType { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string SourceName { get; set; }


        /// <summary>
        /// AssetId 0 is omitted on output like Id, while AssetNumber and AssetName travel beside it
        /// as plain text.
        /// </summary>
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public int AssetId { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string AssetNumber { get; set; }

       
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string AssetName { get; set; }


        /// <summary>
        /// XmlElement on a list makes XmlSerializer write each item as its own repeated Configs
        /// element with no wrapper, while DataContractSerializer writes one Configs element holding
        /// the items, so the two wire shapes differ and a reader must use the serializer the writer
        /// used.
        /// </summary>
        [System.Runtime.Serialization.DataMember(EmitDefaultValue=false)]
        [XmlElement]
        public List<BIMImportConfig> Configs {get;set;}

        
        /// <summary>
        /// These are the import's top-level options, and each config keeps its own Options list as
        /// well; nothing in these classes keeps the two in step.
        /// </summary>
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public List<BIMImportOption> Options { get; set; }

        
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public List<BIMImportProduct> Products { get; set; }


    }

    /// <summary>
    /// A named, coded group of options. Its Options list and BIMImportOption.Config can point at
    /// each other, and neither serializer here is set to track references, so a graph where an
    /// option's Config lists that same option back cannot be serialized.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportConfig
    {
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Name { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Code{ get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Description { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public List<BIMImportOption> Options { get; set; }
    }

    /// <summary>
    /// One option identified by name, abbreviation and code; Condition is free text that these
    /// classes do not interpret.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportOption
    {
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Name { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Abbreviation { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Code { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Condition { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Description { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public BIMImportConfig Config { get; set; }
    }

    /// <summary>
    /// One product row of the import, with descriptive text, a decimal Quantity and optional links
    /// to a config and an option.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportProduct
    {
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Name { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Description { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Level { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string SKU { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Unit { get; set; }


        /// <summary>
        /// Decimal keeps fractional amounts such as 12.5 exact. A Quantity of 0 is dropped on
        /// output and reads back as 0, so zero and absent cannot be told apart.
        /// </summary>
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public decimal Quantity { get; set; }


        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Use { get; set; }

        
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Phase { get; set; }

        
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Style { get; set; }

        
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public string Manufacturer { get; set; }

        
        /// <summary>
        /// Config and Option have no XmlElement, but XmlSerializer still writes public read/write
        /// properties as elements by default, so they still appear in XML output.
        /// </summary>
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        public BIMImportConfig Config { get; set; }

        
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        public BIMImportOption Option { get; set; }

        
        /// <summary>
        /// Parameters and ElementIds hold small wrapper objects rather than plain strings, so each
        /// value travels inside its own element.
        /// </summary>
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        [XmlElement]
        public List<BIMImportParameter> Parameters { get; set; }


        
        [System.Runtime.Serialization.DataMember(EmitDefaultValue= false)]
        [XmlElement]
        public List<BIMImportProductElementIds> ElementIds { get; set; }
    }
    /// <summary>
    /// A name and value pair attached to a product.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportParameter
    {
        /// <summary>
        /// Objects built in code start with an empty Value. DataContractSerializer does not run
        /// constructors when reading, so a deserialized parameter whose Value was absent keeps
        /// null. Because null, not the empty string, is the default, Value "" is still written and
        /// round-trips as "", while null produces no Value element.
        /// </summary>
        public BIMImportParameter()
        {
            Value = "";
        }
        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        public string Name { get; set; }

        [System.Runtime.Serialization.DataMember(EmitDefaultValue = false)]
        public string Value { get; set; }
    }

    /// <summary>
    /// Wraps a single element id string; a null Value is left out, so the object serializes as an
    /// empty element.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportProductElementIds
    {
        [System.Runtime.Serialization.DataMember(EmitDefaultValue=false)]
        public string Value { get; set; }
    }
}
