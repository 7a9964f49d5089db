/*
 * Resource type definition with a name, accepted file types held as one string, notes and a sort
 * order for listing.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class SelectionResourceType
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string FileTypes { get; set; }

        [DataMember]
        public string Notes { get; set; }

        [DataMember]
        public int SortOrder { get; set; }
    }
}
