/*
 * Pairs a StructuralOption with a House, holding both objects rather than their ids.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class OptionToHouse
    {
        [DataMember]
        public StructuralOption Option { get; set; }
        [DataMember]
        public House House { get; set; }
    }
}
