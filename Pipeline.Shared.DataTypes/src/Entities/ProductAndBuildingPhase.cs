/*
 * Pairs one Product with its BuildingPhase as two nested objects.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class ProductAndBuildingPhase
    {
        [DataMember]
        public Product Product { get; set; }

        [DataMember]
        public BuildingPhase BuildingPhase { get; set; }
    }
}
