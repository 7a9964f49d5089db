/*
 * Extends StructuralOption with a size, parent and child ids, and a dependent condition kept as a
 * string.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class HouseOption : StructuralOption
    {
        [DataMember]
        public int Size { get; set; }

        [DataMember]
        public int ChildId { get; set; }

        [DataMember]
        public int ParentId { get; set; }

        [DataMember]
        public string DependentCondition { get; set; }
    }
}
