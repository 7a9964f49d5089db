/*
 * Pairs a file's name, type name, source name and import date with a BIMImport object in one data
 * contract; every member is written even when null.
 */
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BIMImportFile
    {
        [System.Runtime.Serialization.DataMember]
        public string FileName { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string TypeName { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string SourceName { get; set; }

        /// <summary>
        /// Held as text like BIMImport.ImportDate, with no parsing.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string ImportDate { get; set; }

        [System.Runtime.Serialization.DataMember]
        public BIMImport BIMImport { get; set; }
    }
}
