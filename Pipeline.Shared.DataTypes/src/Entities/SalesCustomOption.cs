/*
 * Serializable custom option on a sale: an id, name, description, a file string, a structural
 * flag, a price and an approval flag.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class SalesCustomOption
    {
        [DataMember]
        public int CustomOptionId { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public string File { get; set; }

        /// <summary>
        /// The DataMember sets no Name, so the element is written with the lower-case name
        /// isStructural.
        /// </summary>
        [DataMember]
        public bool isStructural { get; set; }

        [DataMember]
        public decimal Price { get; set; }

        [DataMember]
        public bool IsApproved { get; set; }
    }
}
