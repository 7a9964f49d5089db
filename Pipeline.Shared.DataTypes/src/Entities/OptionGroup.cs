/*
 * Option group with a name, a sort order and a ParentId that refers to another group by integer id
 * rather than by object.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class OptionGroup
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public int ParentId { get; set; }
        
        [DataMember]
        public int SortOrder { get; set; }
    }
}
