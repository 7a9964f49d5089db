/*
 * Ties a StructuralOption to a House with square footage, image file details, cost, flags and a
 * message.
 */
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.Data.SqlTypes;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class StructuralHouseOption
    {
        [DataMember]
        public int StructuralHouseOptionId { get; set; }
        [DataMember]
        public int SquareFootage { get; set; }
        [DataMember]
        public bool DefaultElevation { get; set; }
        [DataMember]
        public bool Active { get; set; }
        [DataMember]
        public string ImageFilename { get; set; }
        [DataMember]
        public string ImageAbsolutePath { get; set; }
        [DataMember]
        public string ImageDirectory { get; set; }
        [DataMember]
        public decimal Cost { get; set; }
        [DataMember]
        public string Message { get; set; }
        /// <summary>
        /// These public fields start with new objects, so instances made with new never hold null
        /// here. DataContractSerializer skips constructors and initializers, so after
        /// deserialization these are null when their elements are absent.
        /// </summary>
        [DataMember]
        public StructuralOption StructuralOption = new StructuralOption();
        [DataMember]
        public House House = new House();
    }
}
