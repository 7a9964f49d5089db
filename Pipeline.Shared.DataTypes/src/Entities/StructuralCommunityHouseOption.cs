/*
 * Offers a StructuralHouseOption in a specific Community, with always-available and standard flags
 * and a community-level cost.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class StructuralCommunityHouseOption
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public StructuralHouseOption StructuralHouseOption { get; set; }
        [DataMember]
        public Community Community { get; set; }
        [DataMember]
        public bool AlwaysAvailable { get; set; }
        [DataMember]
        public bool Standard { get; set; }
        /// <summary>
        /// This cost is separate from the Cost on StructuralHouseOption, and nothing here chooses
        /// between them.
        /// </summary>
        [DataMember]
        public decimal Cost { get; set; }
    }
}
